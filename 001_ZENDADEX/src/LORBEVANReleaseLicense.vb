' Exposes a geoprocessing tool with three optional inputs: a feature layer, a raster layer and a
' TIN layer. Validate runs the standard checks, then counts the non-empty inputs and adds an error
' when none is set, so at least one input is needed before the tool can run. Execute does not read
' the parameter values; it builds a ReleaseLicense command string and passes it to the external
' runner, reporting a False result or an exception as an error.
Imports ESRI.ArcGIS.CatalogUI
Imports ESRI.ArcGIS.esriSystem
Imports ESRI.ArcGIS.Geodatabase
Imports ESRI.ArcGIS.Geometry
Imports ESRI.ArcGIS.Geoprocessing
Imports ESRI.ArcGIS.DataSourcesFile
Imports System.Runtime.InteropServices.Marshal

Imports System.Runtime.InteropServices
Imports System.IO
Imports System.Math
Imports System.IO.File
Imports ZENDADEX.ETCommon
Imports ZENDADEX.LORBEVANUtils
Imports ZENDADEX.ET_Utils

''' <summary>
''' Same two-interface contract as the other tools: IGPFunction for parameters, validation and
''' execution, and IGPToolBackground for background capability.
''' </summary>
Public Class LORBEVANReleaseLicense
    Implements ESRI.ArcGIS.Geoprocessing.IGPFunction
    Implements ESRI.ArcGIS.Geoprocessing.IGPToolBackground

#Region "Internal Properties"
    ''' <summary>
    ''' Scratch value overwritten by Validate for each parameter as it is unpacked.
    ''' </summary>
    Private pGPValue As IGPValue
    ''' <summary>
    ''' Lazily filled parameter definitions, reused across Validate calls on this instance.
    ''' </summary>
    Private pArray As IArray
    Private pGPUtilities As ESRI.ArcGIS.Geoprocessing.GPUtilities = New ESRI.ArcGIS.Geoprocessing.GPUtilitiesClass

    Public Property CanRunInBackground() As Boolean Implements IGPToolBackground.CanRunInBackground
        Get
            ' Background permission is taken from ET_AllowBackground; the setter is empty, so
            ' assigned values are dropped.
            Return ET_AllowBackground()
        End Get
        Set(ByVal value As Boolean)
        End Set
    End Property

#End Region

#Region "ESRII GPFunction Implementation"
    Private ReadOnly Property IGPFunction_DisplayName() As String Implements IGPFunction.DisplayName
        Get
            Return "Release concurrent license"
        End Get
    End Property

    Private ReadOnly Property IGPFunction_FullName() As IName Implements IGPFunction.FullName
        Get
            ' The identifier is passed to CreateFunctionNames, and the returned object is cast to
            ' IName.
            Dim ID As Integer = 107
            Return CType(CreateFunctionNames(ID), IName)
        End Get
    End Property

    Private ReadOnly Property IGPFunction_HelpContext() As Integer Implements IGPFunction.HelpContext
        Get
            ' Topic number within the help file returned by HelpFile.
            Return 2050
        End Get
    End Property

    Private ReadOnly Property IGPFunction_HelpFile() As String Implements IGPFunction.HelpFile
        Get
            Return My.Application.Info.DirectoryPath & "\" & "ETGeoWizards.chm"
        End Get
    End Property

    Private ReadOnly Property IGPFunction_MetadataFile() As String Implements IGPFunction.MetadataFile
        Get
            Return "LORBEVANReleaseLicense.xml"
        End Get
    End Property

    Private ReadOnly Property IGPFunction_Name() As String Implements IGPFunction.Name
        Get
            Return "LORBEVANReleaseLicense"
        End Get
    End Property

    Private ReadOnly Property IGPFunction_DialogCLSID() As UID Implements IGPFunction.DialogCLSID
        Get
            ' Nothing selects the framework's default parameter dialog.
            Return Nothing
        End Get
    End Property

    Private Function IGPFunction_GetRenderer(ByVal pParam As ESRI.ArcGIS.Geoprocessing.IGPParameter) As Object Implements IGPFunction.GetRenderer
        Return Nothing
    End Function

    Private Function IGPFunction_IsLicensed() As Boolean Implements IGPFunction.IsLicensed
        Return True
    End Function

    Private ReadOnly Property IGPFunction_ParameterInfo() As IArray Implements IGPFunction.ParameterInfo
        Get
            Try
                Dim pParamList As IArray = New ESRI.ArcGIS.esriSystem.Array
                ' Input Feature Class 
                Dim pParam As IGPParameterEdit = New ESRI.ArcGIS.Geoprocessing.GPParameter
                pParam.DataType = New ESRI.ArcGIS.Geoprocessing.GPFeatureLayerType
                pParam.Value = New ESRI.ArcGIS.Geoprocessing.GPFeatureLayer
                pParam.Direction = esriGPParameterDirection.esriGPParameterDirectionInput
                pParam.DisplayName = "Input Feature Class"
                pParam.Name = "Input_Feature_Class"
                pParam.Enabled = True
                ' All three inputs are optional at the framework level; the rule that one must be
                ' present is enforced in Validate.
                pParam.ParameterType = esriGPParameterType.esriGPParameterTypeOptional
                pParamList.Add(pParam)

                ' Input Raster
                pParam = New ESRI.ArcGIS.Geoprocessing.GPParameter
                pParam.DataType = New ESRI.ArcGIS.Geodatabase.DERasterDatasetType
                ' The second assignment replaces the first, so this parameter takes raster layers,
                ' with an empty raster dataset element as its starting value.
                pParam.DataType = New ESRI.ArcGIS.Geoprocessing.GPRasterLayerType
                pParam.Value = New ESRI.ArcGIS.Geodatabase.DERasterDatasetClass
                pParam.Direction = esriGPParameterDirection.esriGPParameterDirectionInput
                pParam.DisplayName = "Input Raster"
                pParam.Enabled = True
                pParam.Name = "Input_Raster"
                pParam.ParameterType = esriGPParameterType.esriGPParameterTypeOptional
                pParamList.Add(pParam)

                ' Input Tin
                pParam = New ESRI.ArcGIS.Geoprocessing.GPParameter
                pParam.DataType = New ESRI.ArcGIS.Geoprocessing.GPTinLayerType
                pParam.Value = New ESRI.ArcGIS.Geoprocessing.GPTinLayer
                pParam.Direction = esriGPParameterDirection.esriGPParameterDirectionInput
                pParam.DisplayName = "Input TIN"
                pParam.Enabled = True
                pParam.Name = "input_tin"
                pParam.ParameterType = esriGPParameterType.esriGPParameterTypeOptional
                pParamList.Add(pParam)

                Return pParamList
            Catch
                Return Nothing
            End Try
        End Get
    End Property

    Private Function IGPFunction_Validate(ByVal paramvalues As IArray, ByVal updateValues As Boolean, ByVal envMgr As ESRI.ArcGIS.Geoprocessing.IGPEnvironmentManager) As IGPMessages Implements IGPFunction.Validate
        Dim pFeatCls As IFeatureClass = Nothing
        Dim pGPMessage As IGPMessage
        Dim pMessages As IGPMessages = New GPMessages
        Dim pParam As IGPParameter
        Dim pParam2 As IGPParameter
        Dim ErrString As String = String.Empty

        Try
            ' Get the arguments
            Dim count As Integer = 0
            If pArray Is Nothing Then
                ' Built once and then reused by later validation passes.
                pArray = IGPFunction_ParameterInfo
            End If
            ' Standard per-parameter checks run first; the count below adds a rule across the
            ' three parameters.
            pMessages = pGPUtilities.InternalValidate(pArray, paramvalues, updateValues, True, envMgr)

            For i As Integer = 0 To pArray.Count - 1
                pParam = pArray.Element(i)
                pParam2 = paramvalues.Element(i)
                pGPValue = pGPUtilities.UnpackGPValue(pParam2)
                pGPMessage = pMessages.GetMessage(i)
                ' Counts set inputs; for example, a raster alone gives count 1 and passes, while
                ' three empty inputs give 0 and trigger the error.
                If Not pGPValue.IsEmpty Then
                    count = count + 1
                End If
            Next
            If count = 0 Then
                ' AddError appends a new message instead of replacing a per-parameter one, so the
                ' error applies to the tool as a whole.
                pMessages.AddError(2, "At least one input needed")
            End If

            Return pMessages
        Catch ex As Exception
            pMessages.AddError(2, "EH " & Err.Description & " Validate")
            ' Exceptions become a severity-2 error text rather than escaping to the framework.
            Return pMessages
        End Try
    End Function

    Private Sub IGPFunction_Execute(ByVal paramvalues As IArray, ByVal trackcancel As ITrackCancel, ByVal envMgr As ESRI.ArcGIS.Geoprocessing.IGPEnvironmentManager, ByVal message As IGPMessages) Implements IGPFunction.Execute
        Dim pInFeatCls As IFeatureClass = Nothing

        Try
            Dim UseLog As String = "Check log file for details."
            Dim FunctionName As String = "ReleaseLicense"
            ' pInFeatCls is declared Nothing above and never assigned from paramvalues, so the
            ' quoted part does not depend on the inputs the user chose.
            Dim FirstPart As String = """" & UsedInGP.ET_GetDatasetPath(pInFeatCls) & """"
            Dim ToolString As String = FunctionName & " " & FirstPart

            Dim Go As Boolean
            ' The runner reports success as a Boolean; this command is its only work.
            Go = LORBEVAN_RunVELVONO.LORBEVAN_RunFunction(ToolString)

            If Go = False Then
                ' No Exit Sub is needed here, since nothing follows the failure report.
                message.AddError(2, "Error occured in " & FunctionName & UseLog)
            End If

        Catch ex As Exception
            ' Exceptions are logged as severity-2 errors carrying Err.Description.
            message.AddError(2, "ReleaseLicense: " & Err.Description)
        End Try
    End Sub
#End Region

End Class
