' A geoprocessing tool that turns point features into polylines, using a direction and a distance
' read from fields of each feature. ParameterInfo defines six parameters in a fixed order: points,
' output, direction field, distance field, direction type and direction unit. Validate and Execute
' both address these parameters by index. Validate builds the output schema from the input's
' fields and marks it as polyline. Execute does no geometry work itself: it puts the parameter
' values into one space-separated command string and hands it to
' LORBEVAN_RunVELVONO.LORBEVAN_RunFunction, which reports only success or failure.
Option Explicit On
#Region "Imports"
Imports ESRI.ArcGIS.Geodatabase
Imports ESRI.ArcGIS.Geoprocessing
Imports ESRI.ArcGIS.Geometry
Imports ESRI.ArcGIS.esriSystem
Imports ESRI.ArcGIS.DataSourcesFile
Imports System.Runtime.InteropServices
Imports System.IO
Imports System.Xml

Imports ZENDADEX.ETAO_Functions
Imports ZENDADEX.LORBEVANUtils
#End Region
Public Class LORBEVANLinesFromPointDirDist
    Implements IGPFunction, IGPToolBackground
    ''' <summary>
    ''' Scratch holder that is reused each time a parameter value is unpacked, in both Validate and
    ''' Execute. It keeps only the last value read and carries no meaning between calls.
    ''' </summary>
    Private pGPValue As IGPValue
    ''' <summary>
    ''' Validate fills this with the parameter definitions only when it is Nothing. Execute
    ''' overwrites it with the runtime values, so any Validate call after Execute reads display
    ''' names from those values.
    ''' </summary>
    Private pArray As IArray
    Private pGPUtilities As GPUtilities = New GPUtilitiesClass

    ''' <summary>
    ''' The getter returns a shared setting from ETCommon, and the setter discards its value, so
    ''' assigning this property has no effect.
    ''' </summary>
    Public Property CanRunInBackground() As Boolean Implements ESRI.ArcGIS.Geoprocessing.IGPToolBackground.CanRunInBackground
        Get
            Return ETCommon.ET_AllowBackground
        End Get
        Set(ByVal value As Boolean)

        End Set
    End Property

    Private ReadOnly Property IGPFunction_DisplayName() As String Implements IGPFunction.DisplayName
        Get
            Return "Lines from Points Direction and Distance"
        End Get
    End Property

    Private ReadOnly Property IGPFunction_FullName() As IName Implements IGPFunction.FullName
        Get
            Return CType(LORBEVANUtils.CreateFunctionNames(98), ESRI.ArcGIS.esriSystem.IName)
        End Get
    End Property

    Private ReadOnly Property IGPFunction_HelpContext() As Integer Implements IGPFunction.HelpContext
        Get
            Return 1084
        End Get
    End Property

    Private ReadOnly Property IGPFunction_HelpFile() As String Implements IGPFunction.HelpFile
        Get
            ' The help file is looked up in the folder of the running application, so it has to be
            ' deployed next to it.
            Return My.Application.Info.DirectoryPath & "\ETGeoWizards.chm"
        End Get
    End Property

    Private ReadOnly Property IGPFunction_MetadataFile() As String Implements IGPFunction.MetadataFile
        Get
            Return "LORBEVANLinesFromPointDirDist.xml"
        End Get
    End Property

    Private ReadOnly Property IGPFunction_Name() As String Implements IGPFunction.Name
        Get
            Return "LORBEVANLinesFromPointDirDist"
        End Get
    End Property

    Private ReadOnly Property IGPFunction_DialogCLSID() As ESRI.ArcGIS.esriSystem.UID Implements IGPFunction.DialogCLSID
        Get
            'no UI
            Return Nothing
        End Get
    End Property


    ''' <summary>
    ''' Returning Nothing leaves the rendering of output parameters to the framework.
    ''' </summary>
    Private Function IGPFunction_GetRenderer(ByVal pParam As ESRI.ArcGIS.Geoprocessing.IGPParameter) As Object Implements IGPFunction.GetRenderer
        Return Nothing
    End Function


    ''' <summary>
    ''' Always reports the tool as licensed; no license check is made here.
    ''' </summary>
    Private Function IGPFunction_IsLicensed() As Boolean Implements IGPFunction.IsLicensed
        Return True
    End Function
    ''' <summary>
    ''' Builds a new array on every read, and the order of additions fixes the indices that Validate
    ''' and Execute use. Inserting or reordering a parameter means updating both. If any
    ''' construction step throws, the property returns Nothing instead of a partial array.
    ''' </summary>
    Private ReadOnly Property IGPFunction_ParameterInfo() As ESRI.ArcGIS.esriSystem.IArray Implements IGPFunction.ParameterInfo
        Get

            Dim paramClsId As New UIDClass
            Try
                ' This one UID instance is assigned below as the ControlCLSID of both the
                ' direction and the distance parameters.
                paramClsId.Value = "{DA8EA070-AD53-11D5-A685-0008C711C8C1}" 'Double Control

                Dim pParameterArray As IArray
                pParameterArray = New ESRI.ArcGIS.esriSystem.ArrayClass
                Dim pParam As IGPParameterEdit
                Dim pFeatureClassDomain As IGPFeatureClassDomain

                'Input PointLocation
                pParam = New ESRI.ArcGIS.Geoprocessing.GPParameterClass
                pFeatureClassDomain = New GPFeatureClassDomainClass
                ' Only point geometry is allowed in the domain, so layers of other geometry types
                ' are rejected by the base validation.
                pFeatureClassDomain.AddType(esriGeometryType.esriGeometryPoint)
                pParam.DataType = New GPFeatureLayerTypeClass
                pParam.Domain = pFeatureClassDomain
                pParam.Value = New GPFeatureLayer
                pParam.Direction = ESRI.ArcGIS.Geoprocessing.esriGPParameterDirection.esriGPParameterDirectionInput
                pParam.DisplayName = "Input Dataset"
                ' The direction and distance parameters name this string in AddDependency, so
                ' renaming it requires changing those calls too.
                pParam.Name = "input_dataset"
                pParam.Enabled = True
                pParam.ParameterType = ESRI.ArcGIS.Geoprocessing.esriGPParameterType.esriGPParameterTypeRequired
                pParameterArray.Add(pParam)

                'Output Feature Class
                pParam = New GPParameterClass
                pParam.DataType = New ESRI.ArcGIS.Geodatabase.DEFeatureClassTypeClass
                pParam.Value = New ESRI.ArcGIS.Geodatabase.DEFeatureClassClass
                pParam.Direction = ESRI.ArcGIS.Geoprocessing.esriGPParameterDirection.esriGPParameterDirectionOutput
                pParam.DisplayName = "Output Feature Class"
                pParam.Enabled = True
                pParam.Name = "out_feature_class"
                pParam.ParameterType = ESRI.ArcGIS.Geoprocessing.esriGPParameterType.esriGPParameterTypeRequired
                pParameterArray.Add(pParam)

                'Inputs direction
                pParam = New GPParameterClass
                pParam.DataType = New ESRI.ArcGIS.Geodatabase.FieldTypeClass
                Dim pFieldDomain As IGPFieldDomain = New GPFieldDomainClass
                pFieldDomain.AddType(esriFieldType.esriFieldTypeDouble)
                pFieldDomain.AddType(esriFieldType.esriFieldTypeInteger)
                pFieldDomain.AddType(esriFieldType.esriFieldTypeSingle)
                ' The direction field may be a String, unlike the distance field below. Execute
                ' passes only the field name, so interpreting text values is left to the run
                ' function.
                pFieldDomain.AddType(esriFieldType.esriFieldTypeString)
                pFieldDomain.AddType(esriFieldType.esriFieldTypeSmallInteger)
                pParam.Domain = pFieldDomain
                pParam.Value = New ESRI.ArcGIS.Geodatabase.FieldClass
                pParam.Direction = esriGPParameterDirection.esriGPParameterDirectionInput
                pParam.DisplayName = "Direction field"
                pParam.Enabled = True
                ' The dependency fills the field choices from the fields of the chosen input
                ' dataset.
                pParam.AddDependency("input_dataset")
                pParam.Name = "direction_field"
                pParam.ParameterType = esriGPParameterType.esriGPParameterTypeRequired
                pParam.ControlCLSID = paramClsId
                pParameterArray.Add(pParam)

                pParam = New GPParameterClass
                pParam.DataType = New ESRI.ArcGIS.Geodatabase.FieldTypeClass
                pFieldDomain = New GPFieldDomainClass
                pFieldDomain.AddType(esriFieldType.esriFieldTypeDouble)
                pFieldDomain.AddType(esriFieldType.esriFieldTypeInteger)
                pFieldDomain.AddType(esriFieldType.esriFieldTypeSingle)
                pFieldDomain.AddType(esriFieldType.esriFieldTypeSmallInteger)
                pParam.Domain = pFieldDomain
                pParam.Value = New ESRI.ArcGIS.Geodatabase.FieldClass
                pParam.Direction = esriGPParameterDirection.esriGPParameterDirectionInput
                pParam.DisplayName = "Distance field"
                pParam.Enabled = True
                pParam.AddDependency("input_dataset")
                pParam.Name = "distance_field"
                pParam.ParameterType = esriGPParameterType.esriGPParameterTypeRequired
                pParam.ControlCLSID = paramClsId
                pParameterArray.Add(pParam)

                pParam = New GPParameterClass
                pParam.DataType = New GPStringTypeClass
                pParam.Value = New GPString
                pParam.Direction = esriGPParameterDirection.esriGPParameterDirectionInput
                pParam.DisplayName = "Direction type"
                pParam.Enabled = True
                pParam.Name = "direction_type"
                pParam.ParameterType = esriGPParameterType.esriGPParameterTypeRequired
                Dim pCodedValueDomain As IGPCodedValueDomain = New GPCodedValueDomainClass
                ' The chosen code is copied verbatim into the command string by Execute, so the
                ' codes must match what the run function expects. They must also contain no
                ' spaces, because that string is split on spaces.
                pCodedValueDomain.AddStringCode("NorthAzimuth", "NorthAzimuth")
                pCodedValueDomain.AddStringCode("SouthAzimuth", "SouthAzimuth")
                pCodedValueDomain.AddStringCode("Polar", "Polar")
                pCodedValueDomain.AddStringCode("QuadrantBearing", "QuadrantBearing")
                pParam.Domain = pCodedValueDomain
                pParameterArray.Add(pParam)

                pParam = New GPParameterClass
                pParam.DataType = New GPStringTypeClass
                pParam.Value = New GPString
                pParam.Direction = esriGPParameterDirection.esriGPParameterDirectionInput
                pParam.DisplayName = "Direction unit"
                pParam.Enabled = True
                pParam.Name = "direction_unit"
                pParam.ParameterType = esriGPParameterType.esriGPParameterTypeRequired
                pCodedValueDomain = New GPCodedValueDomainClass
                ' Same rules as the direction type codes: each unit code becomes a single token of
                ' the command string.
                pCodedValueDomain.AddStringCode("DecimalDegrees", "DecimalDegrees")
                pCodedValueDomain.AddStringCode("DegreesMinutesSeconds", "DegreesMinutesSeconds")
                pCodedValueDomain.AddStringCode("Radians", "Radians")
                pCodedValueDomain.AddStringCode("Gradians", "Gradians")
                pCodedValueDomain.AddStringCode("Gons", "Gons")
                pParam.Domain = pCodedValueDomain
                pParameterArray.Add(pParam)

                Return pParameterArray
            Catch
                Return Nothing
            End Try
        End Get
    End Property
    ''' <summary>
    ''' Runs on each parameter change. After the base checks, it derives the schema of the output
    ''' feature class (input fields converted for the target workspace, plus ET_ID, with polyline
    ''' shape) and packs it into the output parameter so that it is known before Execute runs.
    ''' </summary>
    Private Function IGPFunction_Validate(ByVal paramvalues As ESRI.ArcGIS.esriSystem.IArray, ByVal updateValues As Boolean, ByVal envMgr As ESRI.ArcGIS.Geoprocessing.IGPEnvironmentManager) As ESRI.ArcGIS.Geodatabase.IGPMessages Implements IGPFunction.Validate
        Dim messages As IGPMessages = New GPMessagesClass
        Dim paramvar As IGPParameter
        Dim gpParam As IGPParameter
        Dim ClsID As String = String.Empty
        Try
            If pArray Is Nothing Then pArray = IGPFunction_ParameterInfo
            ' InternalValidate performs the standard checks and yields one message per parameter;
            ' the loop reads them by the same index with GetMessage(i).
            messages = pGPUtilities.InternalValidate(pArray, paramvalues, updateValues, True, envMgr) 'Call base validate

            Dim msg As IGPMessage
            For i As Integer = 0 To pArray.Count - 1
                paramvar = pArray.Element(i)
                gpParam = paramvalues.Element(i)
                pGPValue = pGPUtilities.UnpackGPValue(gpParam)
                msg = messages.GetMessage(i)
                ' Empty parameters are skipped, so the output schema is only derived once an
                ' output path has been entered.
                If Not pGPValue.IsEmpty Then
                    If i = 0 Then
                        If pGPUtilities.Exists(pGPValue) Then
                            Dim inputFC As String = pGPValue.GetAsText
                            If inputFC.Contains("%") Then
                                inputFC = ET_Utils.ET_DecodeVars(inputFC)
                            End If
                        End If
                    ElseIf i = 1 Then
                        Dim outFCtext As String = pGPValue.GetAsText
                        ' Variables marked with % are expanded before the workspace type is
                        ' detected, so detection sees the real path.
                        If outFCtext.Contains("%") Then
                            outFCtext = ET_Utils.ET_DecodeVars(outFCtext)
                        End If
                        ' The result is a workspace label. An empty label skips the schema work
                        ' entirely, leaving the output parameter as the user set it.
                        ClsID = UsedInGP.ET_DatasourceTypeDetail(outFCtext)
                        If ClsID <> String.Empty Then

                            Dim gp_Param As IGPParameter
                            Dim gp_Value As IGPValue
                            ' The input parameter at index 0 is read again here because the
                            ' output's fields are derived from the input's fields.
                            gp_Param = CType(paramvalues.Element(0), IGPParameter)
                            gp_Value = pGPUtilities.UnpackGPValue(gp_Param)

                            Dim pDETable As ESRI.ArcGIS.Geodatabase.IDETable = pGPUtilities.DecodeDETable(gp_Value)
                            ' When the input cannot be decoded to a table, for example when it is
                            ' not set yet, validation ends without an output schema.
                            If pDETable Is Nothing Then Return messages
                            Dim pDEFeatureClass As ESRI.ArcGIS.Geodatabase.IDEFeatureClass = pDETable
                            Dim pFieldsEdit As IFieldsEdit = pDETable.Fields
                            Dim pClone As IClone = pFieldsEdit
                            ' The fields are cloned so that converting them and adding ET_ID do
                            ' not change the input dataset's description.
                            Dim pFieldsClone As IFieldsEdit = pClone.Clone
                            Dim pNewFields As IFields = Nothing
                            ' Shapefile outputs get DBF-compatible fields, and PGDB or FGDB
                            ' outputs get geodatabase fields. Any other label replaces the output
                            ' parameter's message with an error.
                            If ClsID = "Shapefile" Then
                                pNewFields = UsedInGP.ET_ConvertToDbfFields2(CType(pFieldsClone, Fields), Nothing)
                            ElseIf ClsID = "PGDB" Or ClsID = "FGDB" Then
                                'check if already exist feature class
                                Dim isValid As Boolean = True
                                ' isValid is filled by the call. An existing feature class flagged
                                ' as not valid stops validation with an error on the output
                                ' parameter.
                                If UsedInGP.ET_DoesPGDBFeatureClassExist(outFCtext, isValid) Then
                                    If Not isValid Then
                                        messages.ReplaceError(i, 2, paramvar.DisplayName & " Cannot use the name specified. Please set a different name for the output.")
                                        Return messages
                                    End If
                                End If
                                pNewFields = UsedInGP.ET_ConvertToPGDBFields2(CType(pFieldsClone, Fields))
                            Else
                                messages.ReplaceError(i, 2, paramvar.DisplayName & " Unsupported output workspace")
                                Return messages
                            End If

                            ' If the conversion returns Nothing, the unconverted clone is kept.
                            If Not (pNewFields Is Nothing) Then pFieldsClone = CType(pNewFields, IFieldsEdit)

                            'Check Need to add ET_ID
                            Dim idx As Long = pFieldsClone.FindField("ET_ID")
                            If idx = -1 Then
                                Dim pField As IFieldEdit = New ESRI.ArcGIS.Geodatabase.FieldClass
                                pField.Name = "ET_ID"
                                pField.Type = esriFieldType.esriFieldTypeInteger
                                pFieldsClone.AddField(pField)
                            End If

                            ' The output value is cloned rather than the input, so the output path
                            ' is kept. Its shape is then forced to polyline, because the tool
                            ' writes lines even though its input is points.
                            pClone = pGPValue
                            Dim pFeatureGPVal As IGPValue = CType(pClone.Clone, IGPValue)
                            pDEFeatureClass = CType(pFeatureGPVal, ESRI.ArcGIS.Geodatabase.IDEFeatureClass)
                            pDEFeatureClass.ShapeType = ESRI.ArcGIS.Geometry.esriGeometryType.esriGeometryPolyline
                            pDETable = CType(pDEFeatureClass, ESRI.ArcGIS.Geodatabase.IDETable)
                            pDETable.Fields = CType(pFieldsClone, ESRI.ArcGIS.Geodatabase.Fields)

                            pFeatureGPVal = pDETable
                            ' Packing the edited value back into the output parameter makes its
                            ' schema visible to the dialog and to chained tools before execution.
                            pGPUtilities.PackGPValue(pFeatureGPVal, gpParam)
                        End If
                    ElseIf i = 2 Then

                    ElseIf i = 3 Then

                    ElseIf i = 4 Then

                    ElseIf i = 5 Then

                    End If
                End If
            Next

            Return messages

        Catch
            ' Any exception during validation becomes a single error carrying Err.Description, and
            ' the messages gathered so far are returned.
            messages.AddError(2, "EH " & Err.Description & " Validate")
            Return messages
        End Try
    End Function

    ''' <summary>
    ''' Reads the six parameters by index, applies the overwrite setting, then delegates the line
    ''' building to the run function through a command string.
    ''' </summary>
    Private Sub IGPFunction_Execute(ByVal paramvalues As ESRI.ArcGIS.esriSystem.IArray, ByVal trackcancel As ESRI.ArcGIS.esriSystem.ITrackCancel, ByVal envMgr As ESRI.ArcGIS.Geoprocessing.IGPEnvironmentManager, ByVal message As ESRI.ArcGIS.Geodatabase.IGPMessages) Implements IGPFunction.Execute

        Dim pInputFC As IFeatureClass = Nothing

        Try
            pArray = paramvalues
            Dim gpParam As IGPParameter = pArray.Element(0)
            pGPValue = gpParam.Value
            ' In a model, values can arrive wrapped in variables, so each parameter is unpacked
            ' before it is used; the same pattern repeats for every index below.
            If TypeOf pGPValue Is IGPVariable Then pGPValue = pGPUtilities.UnpackGPValue(pGPValue)
            Dim pQueryFilter As IQueryFilter = Nothing
            ' Fills pInputFC by reference from the layer value; its dataset path is needed later
            ' for the command string.
            pGPUtilities.DecodeFeatureLayer(pGPValue, pInputFC, pQueryFilter)

            gpParam = pArray.Element(1)
            pGPValue = gpParam.Value
            If TypeOf pGPValue Is IGPVariable Then pGPValue = pGPUtilities.UnpackGPValue(pGPValue)
            Dim outFC As String = pGPValue.GetAsText

            With CType(envMgr, ESRI.ArcGIS.Geoprocessing.IGeoProcessorSettings)
                ' An existing output is handled according to the OverwriteOutput setting: it is
                ' deleted with a warning, or the run stops with an error before any work is done.
                If pGPUtilities.Exists(pGPValue) Then
                    If .OverwriteOutput Then
                        ' Warn the pGPUtilities.Exists. It will be overwritten.
                        message.AddWarning(outFC & " exists. It will be overwritten")
                        pGPUtilities.Delete(pGPValue)
                    Else
                        ' Warn the pGPUtilities.Exists. Overwrite is turned off.
                        message.AddError(2, outFC & " exists. If you want to overwrite output, please change the setting in Geoprocessing Options")
                        Exit Sub
                    End If
                End If
            End With

            gpParam = pArray.Element(2)
            pGPValue = gpParam.Value
            If TypeOf pGPValue Is IGPVariable Then pGPValue = pGPUtilities.UnpackGPValue(pGPValue)
            Dim directionField As String = pGPValue.GetAsText

            gpParam = pArray.Element(3)
            pGPValue = gpParam.Value
            If TypeOf pGPValue Is IGPVariable Then pGPValue = pGPUtilities.UnpackGPValue(pGPValue)
            Dim distanceField As String = pGPValue.GetAsText

            gpParam = pArray.Element(4)
            pGPValue = gpParam.Value
            If TypeOf pGPValue Is IGPVariable Then pGPValue = pGPUtilities.UnpackGPValue(pGPValue)
            Dim directionType As String = pGPValue.GetAsText

            gpParam = pArray.Element(5)
            pGPValue = gpParam.Value
            If TypeOf pGPValue Is IGPVariable Then pGPValue = pGPUtilities.UnpackGPValue(pGPValue)
            Dim directionUnit As String = pGPValue.GetAsText

            'ET_RunFunction
            Dim errFunction As String = "Check log file for details."
            Dim tbName As String = "LinesFromPointDirDist"
            ' The input and output paths are wrapped in quotes so that spaces inside them survive
            ' splitting. The field names and codes are appended unquoted, so each of them must be
            ' a single token.
            Dim inputfc As String = """" & UsedInGP.ET_GetDatasetPath(pInputFC) & """"
            Dim outputfc As String = """" & outFC & """"
            ' The token order follows the parameter order. For example, input pts.shp, output
            ' lines.shp, fields BRG and LEN, NorthAzimuth and DecimalDegrees produce:
            ' LinesFromPointDirDist "pts.shp" "lines.shp" BRG LEN NorthAzimuth DecimalDegrees.
            Dim theParam As String = tbName & " " & inputfc & " " & outputfc & " " & directionField & " " & distanceField & " " & directionType & " " & directionUnit

            Dim bSuccess As Boolean
            ' Only a Boolean comes back, so a failure cannot name a specific cause and the error
            ' message refers the user to the log.
            bSuccess = LORBEVAN_RunVELVONO.LORBEVAN_RunFunction(theParam)
            If Not bSuccess Then
                message.AddError(2, "Error occured in " & tbName & errFunction)
                Exit Sub
            End If

        Catch
            ' Any exception during parameter reading, the overwrite check or the call is reported
            ' as one error carrying Err.Description.
            message.AddError(2, "Lines From Point Direction Distance error: " & Err.Description)
        End Try

    End Sub
End Class
