' Defines a geoprocessing tool that takes a feature layer, an output feature class and an optional
' buffer distance, then passes the work to an external routine as one command string.
' ParameterInfo sets the three parameters in a fixed order, and Validate and Execute read them by
' positions 0, 1 and 2, so that order must match in all three members. Validate runs the standard
' checks and, for a workspace output, repackages the output value as a polygon feature class that
' carries the first parameter's fields. Execute decodes the values, handles an existing output
' according to the overwrite setting, builds the command and reports failure through the message
' list. The class fields pGPValue and pArray are shared scratch state between Validate and
' Execute.
Imports ESRI.ArcGIS.Geodatabase
Imports ESRI.ArcGIS.esriSystem
Imports ESRI.ArcGIS.Geoprocessing
Imports ESRI.ArcGIS.DataSourcesFile
Imports ESRI.ArcGIS.CatalogUI
Imports ESRI.ArcGIS.Geometry

Imports System.Runtime.InteropServices
Imports System.IO

''' <summary>
''' Implements IGPToolBackground only to report whether background running is allowed; all the real
''' work is in Validate and Execute.
''' </summary>
Public Class LORBEVANBuildThiessen
    Implements IGPFunction
    Implements IGPToolBackground

    ''' <summary>
    ''' Holds the most recently unpacked parameter value and is overwritten at each step, so its
    ''' content means something only within the current loop pass or statement sequence.
    ''' </summary>
    Private pGPValue As IGPValue
    ''' <summary>
    ''' Validate fills this from ParameterInfo only while it is Nothing; Execute replaces it with
    ''' the values array it receives.
    ''' </summary>
    Private pArray As IArray
    Private pGPUtilities As GPUtilities = New GPUtilities

#Region "Interface Implementations"
    Public Property CanRunInBackground() As Boolean Implements IGPToolBackground.CanRunInBackground
        Get
            ' The answer comes from ETCommon on each read; the setter ignores what is assigned.
            CanRunInBackground = ETCommon.ET_AllowBackground()
        End Get
        Set(ByVal value As Boolean)
        End Set
    End Property

    Private ReadOnly Property IGPFunction_DisplayName() As String Implements IGPFunction.DisplayName
        Get
            IGPFunction_DisplayName = "Build Thiessen Polygons"
        End Get
    End Property


    Private ReadOnly Property IGPFunction_FullName() As IName Implements IGPFunction.FullName
        Get
            ' Takes the tool's name object from the shared LORBEVANUtils factory by a fixed index.
            Dim pName As IName = CType(LORBEVANUtils.CreateFunctionNames(19), IName)
            IGPFunction_FullName = pName
        End Get
    End Property

    Private ReadOnly Property IGPFunction_HelpContext() As Integer Implements IGPFunction.HelpContext
        Get
            IGPFunction_HelpContext = 1132
        End Get
    End Property

    Private ReadOnly Property IGPFunction_HelpFile() As String Implements IGPFunction.HelpFile
        Get
            ' The help file is resolved next to the running application's directory, so it must be
            ' deployed there.
            Return My.Application.Info.DirectoryPath & "\ETGeoWizards.chm"
        End Get
    End Property

    Private ReadOnly Property IGPFunction_MetadataFile() As String Implements IGPFunction.MetadataFile
        Get
            IGPFunction_MetadataFile = "LORBEVANBuildThiessen.xml"
        End Get
    End Property

    Private ReadOnly Property IGPFunction_Name() As String Implements IGPFunction.Name
        Get
            IGPFunction_Name = "LORBEVANBuildThiessen"
        End Get
    End Property

    Private ReadOnly Property IGPFunction_DialogCLSID() As UID Implements IGPFunction.DialogCLSID
        Get
            IGPFunction_DialogCLSID = Nothing
        End Get
    End Property

    Private Function IGPFunction_GetRenderer(ByVal pParam As IGPParameter) As Object Implements IGPFunction.GetRenderer
        Return Nothing
    End Function

    Private Function IGPFunction_IsLicensed() As Boolean Implements IGPFunction.IsLicensed
        Return True
    End Function

    Private ReadOnly Property IGPFunction_ParameterInfo() As IArray Implements IGPFunction.ParameterInfo
        Get
            ' A new array is built on every read, and any failure while building it returns
            ' Nothing instead of throwing.
            Try
                Dim pParamArr As IArray = New ESRI.ArcGIS.esriSystem.Array
                Dim pParam As IGPParameterEdit = New GPParameter
                With pParam
                    .DataType = New GPFeatureLayerType
                    .Value = New GPFeatureLayer
                    .Direction = esriGPParameterDirection.esriGPParameterDirectionInput
                    .DisplayName = "Input Dataset"
                    .Name = "input_dataset"
                    .Enabled = True
                    .ParameterType = esriGPParameterType.esriGPParameterTypeRequired
                End With
                pParamArr.Add(pParam)
                ' A fresh GPParameter is needed before each block, because the array keeps a
                ' reference to the object added and reusing it would change the entry already
                ' stored.
                pParam = New GPParameter
                With pParam
                    .DataType = New DEFeatureClassType
                    .Value = New DEFeatureClass
                    .Direction = esriGPParameterDirection.esriGPParameterDirectionOutput
                    .DisplayName = "Output Feature Class"
                    .Enabled = True
                    .Name = "out_feature_class"
                    .ParameterType = esriGPParameterType.esriGPParameterTypeRequired
                End With
                pParamArr.Add(pParam)
                pParam = New GPParameter
                With pParam
                    .DataType = New GPDoubleType
                    .Value = New GPDouble
                    .Direction = esriGPParameterDirection.esriGPParameterDirectionInput
                    .DisplayName = "Buffer distance"
                    .Enabled = True
                    .Name = "buffer_distance"
                    ' Optional, so it may arrive empty; Execute then treats it as 0.
                    .ParameterType = esriGPParameterType.esriGPParameterTypeOptional
                End With
                pParamArr.Add(pParam)
                Return pParamArr
            Catch
                Return Nothing
            End Try
        End Get
    End Property

    Private Function IGPFunction_Validate(ByVal paramvalues As IArray, ByVal updateValues As Boolean, ByVal envMgr As IGPEnvironmentManager) As IGPMessages Implements IGPFunction.Validate
        Dim pMessages As IGPMessages = New GPMessages
        Try
            ' Parameter definitions are built once and kept for later validations.
            If pArray Is Nothing Then
                pArray = IGPFunction_ParameterInfo
            End If

            ' The standard checks run first; the per-parameter work below only adds to the message
            ' list they return.
            pMessages = pGPUtilities.InternalValidate(pArray, paramvalues, updateValues, True, envMgr)

            Dim pParam As IGPParameter
            Dim pValEdit As IGPParameter

            ' Definitions and values are walked in parallel by index, so both arrays must have the
            ' same count and order.
            For i As Integer = 0 To pArray.Count - 1
                pParam = CType(pArray.Element(i), IGPParameter)
                pValEdit = CType(paramvalues.Element(i), IGPParameter)
                pGPValue = pGPUtilities.UnpackGPValue(pValEdit)

                Dim pMessage As IGPMessage = pMessages.GetMessage(i)

                ' Empty values are skipped, so an unset output or distance gets no extra handling
                ' here.
                If pGPValue.IsEmpty = False Then
                    Select Case i
                        Case 0 'Input Point feature class
                            Dim inFCS As String
                            ' The path text is read, with %-variables expanded, only when the
                            ' input dataset exists.
                            If pGPUtilities.Exists(pGPValue) Then
                                inFCS = pGPValue.GetAsText 'Caters for variables
                                If inFCS.Contains("%") Then
                                    inFCS = ET_Utils.ET_DecodeVars(inFCS)
                                End If
                            End If
                        Case 1 'Output Data Set
                            Dim outFCS As String
                            outFCS = pGPValue.GetAsText
                            ' Model variables written with % are expanded before the path is
                            ' classified.
                            If outFCS.Contains("%") Then
                                outFCS = ET_Utils.ET_DecodeVars(outFCS)
                            End If
                            ' A non-empty result from ET_DatasourceTypeDetail is treated as a
                            ' workspace target; otherwise the output value is left as entered.
                            Dim owpInMLF As String = UsedInGP.ET_DatasourceTypeDetail(outFCS)
                            If Not owpInMLF = String.Empty Then
                                'A workspace (GDB)
                                Dim outParam As IGPParameter = CType(paramvalues.Element(0), IGPParameter)
                                Dim outpValue As IGPValue = pGPUtilities.UnpackGPValue(outParam)
                                ' The field list comes from parameter 0, the input, not from the
                                ' output value.
                                Dim ipPolyDT As IDETable = pGPUtilities.DecodeDETable(outpValue)
                                Dim outPolygonFC As IDEFeatureClass = CType(ipPolyDT, IDEFeatureClass)

                                'Create list of fields used
                                Dim outPolyFLds As ESRI.ArcGIS.Geodatabase.IFieldsEdit = CType(ipPolyDT.Fields, ESRI.ArcGIS.Geodatabase.IFieldsEdit)
                                'Clone 
                                Dim outPolyFLds2 As ESRI.ArcGIS.Geodatabase.IFieldsEdit = CType(CType(outPolyFLds, ESRI.ArcGIS.esriSystem.IClone).Clone(), ESRI.ArcGIS.Geodatabase.IFieldsEdit)
                                'Must clone the IValue
                                Dim outValue2 As IGPValue = CType(CType(pGPValue, IClone).Clone(), IGPValue)
                                ' Polygon shape type is set on the clone, then the cloned input
                                ' fields are assigned, so the output schema shows polygon geometry
                                ' with the input's attribute fields.
                                Dim polyFC As IDEFeatureClass = CType(outValue2, IDEFeatureClass)
                                'Change the shapetype
                                polyFC.ShapeType = esriGeometryType.esriGeometryPolygon
                                ipPolyDT = CType(polyFC, IDETable)
                                ipPolyDT.Fields = CType(outPolyFLds2, IFields)
                                'Repackage value
                                outValue2 = CType(ipPolyDT, IGPValue)
                                ' Writing the result back into the value parameter lets later
                                ' steps see the derived polygon schema.
                                pGPUtilities.PackGPValue(outValue2, pValEdit)
                            End If
                        ' The distance gets no check beyond the standard one.
                        Case 2 'Distance to buffer

                    End Select
                End If
            Next
            'Return the messages.
            IGPFunction_Validate = pMessages
        Catch
            ' Exceptions are turned into an error message with code 2 and returned, not rethrown.
            pMessages.AddError(2, "EH " & Err.Description & " Validate")
            IGPFunction_Validate = pMessages
        End Try
    End Function

    Private Sub IGPFunction_Execute(ByVal paramvalues As IArray, ByVal trackcancel As ITrackCancel, ByVal envMgr As IGPEnvironmentManager, ByVal message As IGPMessages) Implements IGPFunction.Execute
        Try
            Dim pFilter As IQueryFilter = Nothing
            Dim pGPParam As IGPParameter
            Dim pInDataset As IFeatureClass = Nothing
            Dim OutputFCS As String
            Dim pGPEnvironmentMgr As IGeoProcessorSettings
            Dim distanceToBuffer As Double

            pArray = CType(paramvalues, IArray)

            pGPParam = CType(pArray.Element(0), IGPParameter)
            pGPValue = pGPParam.Value
            ' Values that arrive as model variables are unpacked to their underlying value before
            ' use.
            If TypeOf pGPValue Is IGPVariable Then
                pGPValue = pGPUtilities.UnpackGPValue(pGPValue)
            End If
            ' DecodeFeatureLayer fills pInDataset and pFilter through ByRef arguments.
            pGPUtilities.DecodeFeatureLayer(pGPValue, pInDataset, pFilter)

            pGPParam = CType(pArray.Element(1), IGPParameter)
            pGPValue = pGPParam.Value
            If TypeOf pGPValue Is IGPVariable Then
                pGPValue = pGPUtilities.UnpackGPValue(pGPValue)
            End If
            OutputFCS = pGPValue.GetAsText
            pGPEnvironmentMgr = CType(envMgr, IGeoProcessorSettings)
            ' An existing output is deleted with a warning when overwrite is on; otherwise an
            ' error is added and the method leaves before any command is built.
            If pGPUtilities.Exists(pGPValue) Then
                If pGPEnvironmentMgr.OverwriteOutput = True Then
                    message.AddWarning(OutputFCS & " exists. It will be overwritten")
                    pGPUtilities.Delete(pGPValue)
                Else
                    message.AddError(2, OutputFCS & " exists. If you want to overwrite output, please change the setting in Geoprocessing Options")
                    Exit Sub
                End If
            End If

            pGPParam = CType(pArray.Element(2), IGPParameter)
            pGPValue = pGPParam.Value
            If TypeOf pGPValue Is IGPVariable Then
                pGPValue = pGPUtilities.UnpackGPValue(pGPValue)
            End If
            ' For example, "25.5" gives 25.5, while empty or non-numeric text gives 0.0; both
            ' IsNumeric and CDbl follow the current culture.
            If IsNumeric(pGPValue.GetAsText) Then
                distanceToBuffer = CDbl(pGPValue.GetAsText)
            Else
                distanceToBuffer = 0.0
            End If

            Dim sErrorMsg As String = "Check log file for details."
            'Function to be executed
            Dim sFunctionName As String = "BuildThiessen"

            ' Paths are wrapped in double quotes so that paths containing spaces stay single
            ' arguments in the command.
            Dim sInputFC As String = Chr(34) & UsedInGP.ET_GetDatasetPath(pInDataset) & Chr(34)

            Dim sOutputFC As String = Chr(34) & OutputFCS & Chr(34)

            ' For example, input "in.shp", output "out.shp" and distance 25.5 produce:
            ' BuildThiessen "…in.shp" "out.shp" 25.5; an empty distance ends the string with 0.
            Dim sCmd As String = sFunctionName & Space(1) & sInputFC & Space(1) & sOutputFC & Space(1) & CStr(distanceToBuffer)

            ' The external runner reports only success or failure, so the log is the sole source
            ' of detail.
            Dim bResult As Boolean = LORBEVAN_RunVELVONO.LORBEVAN_RunFunction(sCmd)
            If Not bResult Then
                message.AddError(2, "Error occured in " & sFunctionName & sErrorMsg)
            End If
        Catch
            ' Any exception during decoding, deleting or running ends up as a single error
            ' message.
            message.AddError(2, "Build Thiessen error: " & Err.Description)
        End Try
    End Sub
#End Region

End Class
