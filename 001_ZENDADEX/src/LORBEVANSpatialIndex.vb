' Adds a spatial index to the feature class behind a chosen feature layer, as a geoprocessing
' tool. The framework reads ParameterInfo to get a required input layer and a derived output
' feature class, calls Validate as values change, and then calls Execute. Validate runs the
' standard validation, and for an existing input it packs a clone of the input value into the
' derived output, so the output names the same dataset. Execute decodes the input layer to its
' feature class and passes it to ET_AddSpatialIndex, which reports failure through an error
' message. The fields pArray and pGPValue carry state between calls: Validate fills pArray from
' ParameterInfo on first use, and Execute replaces it with the run's values.
Imports System
Imports System.IO
Imports ESRI.ArcGIS.CatalogUI
Imports ESRI.ArcGIS.Geodatabase
Imports ESRI.ArcGIS.Geoprocessing
Imports ESRI.ArcGIS.esriSystem
Imports ESRI.ArcGIS.Geometry
Imports ESRI.ArcGIS.DataSourcesFile
Imports DS = ESRI.ArcGIS.DataSourcesFile

Public Class LORBEVANSpatialIndex

    Implements IGPFunction
    Implements IGPToolBackground
    ''' <summary>
    ''' Holds the most recently unpacked parameter value; it is overwritten on each pass of the
    ''' Validate loop and again in Execute.
    ''' </summary>
    Private pGPValue As IGPValue
    ''' <summary>
    ''' Parameter definitions, filled lazily by Validate and replaced by the runtime values in
    ''' Execute.
    ''' </summary>
    Private pArray As IArray
    Private pGPUtilities As GPUtilities = _
       New GPUtilities

    Public Sub New()

    End Sub

    'sets as background tool
    Public Property CanRunInBackground() As Boolean Implements IGPToolBackground.CanRunInBackground
        Get
            ' Background execution follows a shared setting, and the setter ignores whatever value
            ' it is given.
            Return ETCommon.ET_AllowBackground
        End Get
        Set(ByVal value As Boolean)
        End Set
    End Property

    Private ReadOnly Property IGPFunction_DisplayName() As String Implements ESRI.ArcGIS.Geoprocessing.IGPFunction.DisplayName
        Get
            Return "Add Spatial Index"
        End Get
    End Property

    Private ReadOnly Property IGPFunction_FullName() As ESRI.ArcGIS.esriSystem.IName Implements ESRI.ArcGIS.Geoprocessing.IGPFunction.FullName
        Get
            Dim a As Integer = 32
            Return LORBEVANUtils.CreateFunctionNames(a)
        End Get
    End Property

    'sets help topic
    Private ReadOnly Property IGPFunction_HelpContext() As Integer Implements ESRI.ArcGIS.Geoprocessing.IGPFunction.HelpContext
        Get
            Return 1146
        End Get
    End Property

    Private ReadOnly Property IGPFunction_HelpFile() As String Implements ESRI.ArcGIS.Geoprocessing.IGPFunction.HelpFile
        Get
            ' The help file is looked up in the application's own directory rather than in a fixed
            ' location.
            Return My.Application.Info.DirectoryPath + "\ETGeoWizards.chm"
        End Get
    End Property

    'sets as metadata file
    Private ReadOnly Property IGPFunction_MetadataFile() As String Implements ESRI.ArcGIS.Geoprocessing.IGPFunction.MetadataFile
        Get
            Return "LORBEVANSpatialIndex.xml"
        End Get
    End Property

    Private ReadOnly Property IGPFunction_Name() As String Implements ESRI.ArcGIS.Geoprocessing.IGPFunction.Name
        Get
            Return "LORBEVANSpatialIndex"
        End Get
    End Property

    Private ReadOnly Property IGPFunction_DialogCLSID() As ESRI.ArcGIS.esriSystem.UID Implements ESRI.ArcGIS.Geoprocessing.IGPFunction.DialogCLSID
        Get
            Return Nothing
        End Get
    End Property

    Private Function IGPFunction_GetRenderer(ByVal pParam As IGPParameter) As Object Implements ESRI.ArcGIS.Geoprocessing.IGPFunction.GetRenderer
        Return Nothing
    End Function

    Public Function IsLicensed() As Boolean Implements IGPFunction.IsLicensed
        Return True
    End Function

    Private ReadOnly Property IGPFunction_ParameterInfo() As ESRI.ArcGIS.esriSystem.IArray Implements ESRI.ArcGIS.Geoprocessing.IGPFunction.ParameterInfo
        Get
            ' Any failure while building the parameters yields Nothing instead of an exception.
            Try
                Dim parameterArray As IArray = New ESRI.ArcGIS.esriSystem.Array

                'Input Dataset
                Dim parameter0 As IGPParameterEdit = New GPParameterClass
                parameter0.DataType = New GPFeatureLayerType
                parameter0.Value = New GPFeatureLayer
                parameter0.Direction = esriGPParameterDirection.esriGPParameterDirectionInput

                parameter0.DisplayName = "Input Dataset"
                parameter0.Name = "input_dataset"
                parameter0.Enabled = True
                parameter0.ParameterType = esriGPParameterType.esriGPParameterTypeRequired
                parameterArray.Add(parameter0)


                'Output Feature Class
                Dim parameter1 As IGPParameterEdit = New GPParameterClass
                parameter1.DataType = New DEFeatureClassType
                parameter1.Value = New DEFeatureClass
                parameter1.Direction = esriGPParameterDirection.esriGPParameterDirectionOutput
                parameter1.DisplayName = "Output Feature Class"
                parameter1.Enabled = True
                parameter1.Name = "out_feature_class"
                ' Derived means the user never enters this value; Validate fills it from the
                ' input, so its position at index 1 must match the paramvalues.Element(1) lookup
                ' there.
                parameter1.ParameterType = esriGPParameterType.esriGPParameterTypeDerived
                parameterArray.Add(parameter1)
                ' Return the arguments
                Return parameterArray
            Catch ex As Exception
                Return Nothing
            End Try
        End Get
    End Property


    Private Function IGPFunction_Validate(ByVal paramvalues As IArray, ByVal updateValues As Boolean, ByVal envMgr As IGPEnvironmentManager) As IGPMessages Implements ESRI.ArcGIS.Geoprocessing.IGPFunction.Validate
        Dim outputfeatureclass As IFeatureClass = Nothing
        Dim gpMessage As IGPMessage

        Dim getMessages As IGPMessages = New GPMessages
        Dim gpParameter1, gpParameter2 As IGPParameter
        Dim S As String = String.Empty

        Try

            'Detect if param list is empty (thus Validate is being called for parameter info)
            If pArray Is Nothing Then
                pArray = IGPFunction_ParameterInfo
            End If
            ' InternalValidate yields one message per parameter, and the loop below reads message
            ' i for parameter i, so paramvalues must have the same count and order as pArray.
            getMessages = pGPUtilities.InternalValidate(pArray, paramvalues, updateValues, True, envMgr)
            For i As Integer = 0 To pArray.Count - 1
                gpParameter1 = DirectCast(pArray.Element(i), IGPParameter)
                gpParameter2 = DirectCast(paramvalues.Element(i), IGPParameter)
                pGPValue = pGPUtilities.UnpackGPValue(gpParameter2)
                gpMessage = getMessages.GetMessage(i)
                ' Empty values are skipped, and only parameter 0 gets further handling.
                If Not pGPValue.IsEmpty() Then

                    'GetFeatureClass
                    If i = 0 Then
                        ' The output is derived only when the input dataset actually exists, so a
                        ' typed but missing path leaves it untouched.
                        If pGPUtilities.Exists(pGPValue) Then
                            Dim inputPath As String = pGPValue.GetAsText()
                            If inputPath.Contains("%") Then inputPath = ET_Utils.ET_DecodeVars(inputPath)
                            pGPUtilities.DecodeFeatureLayer(pGPValue, outputfeatureclass, Nothing)

                            ' Cloning gives the output parameter its own value object instead of
                            ' the one held by the input parameter.
                            Dim pCloneGPV As IClone = CType(pGPValue, IClone)
                            Dim pGPV As IGPValue = CType(pCloneGPV.Clone, IGPValue)
                            Dim pDETable As IDETable = pGPUtilities.DecodeDETable(pGPV)
                            ' The output is set only when the cloned value decodes to a dataset
                            ' element; otherwise it keeps its previous value.
                            If Not pDETable Is Nothing Then
                                Dim pGPParameter1 As IGPParameter = CType(paramvalues.Element(1), IGPParameter)
                                pGPUtilities.PackGPValue(pGPV, pGPParameter1)
                            End If
                        End If
                    End If
                End If
            Next
            Return getMessages
        Catch
            ' Any exception is appended to the messages gathered so far and returned, so
            ' validation never throws to the framework.
            getMessages.AddError(2, "EH " & Err.Description & " Validate")
            Return getMessages
        End Try

    End Function

    Private Sub IGPFunction_Execute(ByVal paramvalues As IArray, ByVal trackcancel As ITrackCancel, ByVal envMgr As IGPEnvironmentManager, ByVal message As IGPMessages) Implements ESRI.ArcGIS.Geoprocessing.IGPFunction.Execute

        Dim outputFileName As String
        Dim inputfeatureclass As IFeatureClass = Nothing
        Dim pGPParameterx As IGPParameter

        Try
            'reinit global variables
            pArray = paramvalues
            ' Element 0 is the input layer; the derived output is not read during execution.
            pGPParameterx = pArray.Element(0)
            'variabilize paramvalues
            pGPValue = pGPParameterx.Value
            ' Model variables wrap the real value, so it is unpacked before decoding.
            If TypeOf pGPValue Is IGPVariable Then pGPValue = pGPUtilities.UnpackGPValue(pGPValue)

            ' The feature class comes back through the by-reference argument; if decoding yields
            ' nothing, Nothing is what the index call receives.
            pGPUtilities.DecodeFeatureLayer(pGPValue, inputfeatureclass, Nothing)

            ' Starts empty and goes to the index call, and whatever it holds afterwards is
            ' appended to the failure text.
            outputFileName = String.Empty

            Dim bRetVal As Boolean
            bRetVal = ZZFrom114.ET_AddSpatialIndex(inputfeatureclass, outputFileName)
            ' A False result ends the run with an error, and success adds no message.
            If Not bRetVal Then
                message.AddError(2, "Error occured in Add Spatial Index function " & outputFileName)
                Exit Sub
            End If


        Catch
            ' Exceptions become a geoprocessing error message instead of propagating to the
            ' caller.
            message.AddError(2, "Add Spatial Index error: " & Err.Description)
        End Try
    End Sub

End Class
