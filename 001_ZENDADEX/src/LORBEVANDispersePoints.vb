' Defines a geoprocessing tool that takes a point layer, an output feature class, a non-negative
' tolerance and a Random or Regular method, and passes the work to an external runner as one
' command string. ParameterInfo defines the four parameters in a fixed order, and Validate and
' Execute both read them by that position: 0 input, 1 output, 2 tolerance, 3 method. While the
' user edits, Validate builds the output schema from the input's fields, converts them for the
' output workspace type, adds five tracking fields and packs the result back into the output
' parameter. Execute reads the same four values, applies the overwrite setting, and calls
' LORBEVAN_RunVELVONO.LORBEVAN_RunFunction with a command led by "DispersePoints". The pArray and
' pGPValue fields are shared by both methods.
Imports ESRI.ArcGIS.Geodatabase
Imports ESRI.ArcGIS.esriSystem
Imports ESRI.ArcGIS.Geoprocessing
Imports ESRI.ArcGIS.Geometry
Public Class LORBEVANDispersePoints
    Implements ESRI.ArcGIS.Geoprocessing.IGPFunction
    Implements ESRI.ArcGIS.Geoprocessing.IGPToolBackground
    ''' <summary>
    ''' Scratch value reused by both Validate and Execute; each parameter read overwrites it, so it
    ''' only ever holds the most recently unpacked value.
    ''' </summary>
    Private pGPValue As IGPValue
    ''' <summary>
    ''' Validate fills this lazily from ParameterInfo and uses it for the parameter definitions;
    ''' Execute assigns the runtime values array to it, and any later Validate on the same instance
    ''' reuses that array instead of rebuilding it.
    ''' </summary>
    Private pArray As IArray = Nothing
    Private pGPUtilities As GPUtilities
    ''' <summary>
    ''' A single GPUtilities instance serves every unpack, decode, existence check and delete in
    ''' this class.
    ''' </summary>
    Sub New()
        pGPUtilities = New GPUtilities
    End Sub
    ''' <summary>
    ''' The getter returns the shared ETCommon setting, and the setter discards whatever value it is
    ''' given.
    ''' </summary>
    Property CanRunInBackground() As Boolean Implements IGPToolBackground.CanRunInBackground
        Get
            Return ETCommon.ET_AllowBackground
        End Get
        Set(ByVal value As Boolean)

        End Set
    End Property

    Private ReadOnly Property IGPFunction_DisplayName() As String Implements ESRI.ArcGIS.Geoprocessing.IGPFunction.DisplayName
        Get
            Return "Disperse Points"
        End Get
    End Property
    Private ReadOnly Property IGPFunction_FullName() As ESRI.ArcGIS.esriSystem.IName Implements ESRI.ArcGIS.Geoprocessing.IGPFunction.FullName
        Get
            Return LORBEVANUtils.CreateFunctionNames(88)
        End Get
    End Property
    Private ReadOnly Property IGPFunction_HelpContext() As Integer Implements ESRI.ArcGIS.Geoprocessing.IGPFunction.HelpContext
        Get
            Return 1043
        End Get
    End Property
    Private ReadOnly Property IGPFunction_HelpFile() As String Implements ESRI.ArcGIS.Geoprocessing.IGPFunction.HelpFile
        Get
            ' The help file is resolved beside the running application's directory, not beside
            ' this assembly.
            Return My.Application.Info.DirectoryPath & "\ETGeoWizards.chm"
        End Get
    End Property
    Private ReadOnly Property IGPFunction_MetadataFile() As String Implements ESRI.ArcGIS.Geoprocessing.IGPFunction.MetadataFile
        Get
            Return "LORBEVANDispersePoints.xml"
        End Get
    End Property
    Private ReadOnly Property IGPFunction_Name() As String Implements ESRI.ArcGIS.Geoprocessing.IGPFunction.Name
        Get
            Return "LORBEVANDispersePoints"
        End Get
    End Property
    Private ReadOnly Property IGPFunction_DialogCLSID() As ESRI.ArcGIS.esriSystem.UID Implements ESRI.ArcGIS.Geoprocessing.IGPFunction.DialogCLSID
        Get
            Return Nothing
        End Get
    End Property

    Private Function IGPFunction_GetRenderer(ByVal pParam As ESRI.ArcGIS.Geoprocessing.IGPParameter) As Object Implements ESRI.ArcGIS.Geoprocessing.IGPFunction.GetRenderer
        Return Nothing ' Not Implemented: the GP will use its default renderer
    End Function

    ''' <summary>
    ''' No license check is made, so the tool is always reported as licensed.
    ''' </summary>
    Private Function IGPFunction_IsLicensed() As Boolean Implements ESRI.ArcGIS.Geoprocessing.IGPFunction.IsLicensed
        Return True
    End Function
    ''' <summary>
    ''' Builds a new array on every call; the order of the Add calls is the contract that Validate
    ''' and Execute index into. If anything throws, the property returns Nothing instead of a
    ''' partial array.
    ''' </summary>
    Private ReadOnly Property IGPFunction_ParameterInfo() As ESRI.ArcGIS.esriSystem.IArray Implements ESRI.ArcGIS.Geoprocessing.IGPFunction.ParameterInfo
        Get
            Dim pArray As IArray
            Try
                'Create the parameter array (it automatically starts with no elements)
                pArray = New Array

                'Declare variables
                Dim pGPParam As IGPParameterEdit
                Dim pGeomDef As IGPFeatureClassDomain
                pGPParam = New GPParameter
                pGeomDef = New GPFeatureClassDomain
                ' The feature class domain limits the input parameter to layers with point
                ' geometry.
                pGeomDef.AddType(esriGeometryType.esriGeometryPoint)
                'first parameter input feature dataset
                pGPParam.DataType = New GPFeatureLayerType
                pGPParam.Domain = pGeomDef
                pGPParam.Value = New GPFeatureLayer
                pGPParam.Direction = esriGPParameterDirection.esriGPParameterDirectionInput
                pGPParam.DisplayName = "Input Dataset"
                pGPParam.Name = "input_dataset"
                pGPParam.Enabled = True
                pGPParam.ParameterType = esriGPParameterType.esriGPParameterTypeRequired
                pArray.Add(pGPParam)
                'second parameter output feature class
                pGPParam = New GPParameter
                ' Starts as an empty DEFeatureClass; Validate later replaces its value with a
                ' clone that carries the computed schema.
                pGPParam.DataType = New DEFeatureClassType
                pGPParam.Value = New DEFeatureClass
                pGPParam.Direction = esriGPParameterDirection.esriGPParameterDirectionOutput
                pGPParam.DisplayName = "Output Feature Class"
                pGPParam.Enabled = True
                pGPParam.Name = "out_feature_class"
                pGPParam.ParameterType = esriGPParameterType.esriGPParameterTypeRequired
                pArray.Add(pGPParam)
                'third paramater tolerance distance
                pGPParam = New GPParameter
                ' Validate only rejects negative values, so zero and any positive size pass
                ' through to the command unchanged.
                pGPParam.DataType = New GPDoubleType
                pGPParam.Value = New GPDouble
                pGPParam.Direction = esriGPParameterDirection.esriGPParameterDirectionInput
                pGPParam.DisplayName = "Tolerance"
                pGPParam.Enabled = True
                pGPParam.Name = "tolerance"
                pGPParam.ParameterType = esriGPParameterType.esriGPParameterTypeRequired
                pArray.Add(pGPParam)
                ' Fourth parameter, the disperse method; its value is inserted into the command
                ' text exactly as chosen.
                pGPParam = New GPParameter
                pGPParam.DataType = New GPStringType
                pGPParam.Value = New GPString
                pGPParam.Direction = esriGPParameterDirection.esriGPParameterDirectionInput
                pGPParam.DisplayName = "Disperse Method"
                pGPParam.Enabled = True
                pGPParam.Name = "Disperse_Method"
                pGPParam.ParameterType = esriGPParameterType.esriGPParameterTypeRequired
                Dim CodedValDomain As IGPCodedValueDomain
                ' The coded value domain limits the choice to the two strings that Execute
                ' forwards.
                CodedValDomain = New GPCodedValueDomain
                CodedValDomain.AddStringCode("Random", "Random")
                CodedValDomain.AddStringCode("Regular", "Regular")
                pGPParam.Domain = CodedValDomain
                pArray.Add(pGPParam)


                IGPFunction_ParameterInfo = pArray
            Catch
                IGPFunction_ParameterInfo = Nothing
            End Try
        End Get
    End Property
    ''' <summary>
    ''' Runs the standard validation first, then adds per-parameter checks; error messages are
    ''' placed with ReplaceError at the index of the parameter they concern.
    ''' </summary>
    Private Function IGPFunction_Validate(ByVal paramvalues As ESRI.ArcGIS.esriSystem.IArray, ByVal updateValues As Boolean, ByVal envMgr As ESRI.ArcGIS.Geoprocessing.IGPEnvironmentManager) As ESRI.ArcGIS.Geodatabase.IGPMessages Implements ESRI.ArcGIS.Geoprocessing.IGPFunction.Validate
        Dim pMessages As IGPMessages = New GPMessages
        Try
            'make sure the parameter array is populated
            If pArray Is Nothing Then pArray = IGPFunction_ParameterInfo
            'perform default messages validation
            pMessages = pGPUtilities.InternalValidate(pArray, paramvalues, updateValues, True, envMgr)
            ' The index i stands for the parameter position, so every branch below assumes the
            ' order set in ParameterInfo.
            For i As Integer = 0 To pArray.Count - 1
                'declare a temporary parameter
                Dim pGPParameter2Check As IGPParameter
                Dim pEnParameter2Check As IGPParameter
                pGPParameter2Check = pArray.Element(i)
                'get the value that has been input by the user
                pEnParameter2Check = paramvalues.Element(i)
                'unpack the parameter
                pGPValue = pGPUtilities.UnpackGPValue(pEnParameter2Check)
                ' The message at index i belongs to parameter i, which lets ReplaceError(i, ...)
                ' overwrite only that parameter's status.
                Dim pMsg As IGPMessage = pMessages.GetMessage(i)
                ' Empty values are skipped, so each check only runs once the user has entered
                ' something for that parameter.
                If pGPValue.IsEmpty = False Then
                    'input feature class/layer          
                    If i = 0 Then
                        If (pGPUtilities.Exists(pGPValue) = True) Then
                            Dim aInputFC As String
                            aInputFC = pGPValue.GetAsText
                            If aInputFC.Contains("%") Then
                                aInputFC = ET_Utils.ET_DecodeVars(aInputFC)
                            End If
                        End If
                        'Validate Output Feature Class
                    ElseIf i = 1 Then
                        ' Variables marked with % are expanded before the path is classified, so
                        ' the workspace type is detected on the real path.
                        Dim aOutFCPath As String
                        aOutFCPath = pGPValue.GetAsText
                        If aOutFCPath.Contains("%") Then
                            aOutFCPath = ET_Utils.ET_DecodeVars(aOutFCPath)
                        End If
                        '2C- Create outfc Schema (Need to add fields to hold ID, Status)
                        Dim sWorkSpace As String
                        ' An empty result means the path's workspace type was not recognised; the
                        ' schema step is then skipped without any message.
                        sWorkSpace = UsedInGP.ET_DatasourceTypeDetail(aOutFCPath)
                        If Not sWorkSpace = String.Empty Then
                            Dim pInputGPValue As IGPValue
                            'Get input parameter
                            Dim pEnParam2Check As IGPParameter
                            ' The output schema comes from parameter 0, so it can only be built
                            ' once the input has been set.
                            pEnParam2Check = paramvalues.Element(0)
                            'Get input data as IGPvalue
                            pInputGPValue = pGPUtilities.UnpackGPValue(pEnParam2Check)
                            Dim pDETable As IDETable
                            Dim pDEFeatureclass As IDEFeatureClass
                            Dim pFields As IFields
                            Dim pEFields As IFieldsEdit
                            pDETable = pGPUtilities.DecodeDETable(pInputGPValue)
                            ' If the input cannot be decoded, Exit For ends the loop, and the
                            ' tolerance check at index 2 is skipped on that pass as well.
                            If pDETable Is Nothing Then
                                Exit For
                            Else
                                'Add field 
                                pDEFeatureclass = pDETable
                                pEFields = pDETable.Fields
                                Dim pCloneEFields As IClone
                                pCloneEFields = pEFields
                                Dim pCloneEFields2 As IFieldsEdit
                                ' The fields are cloned so the AddField calls below change only
                                ' the output schema and leave the input's collection as it was.
                                pCloneEFields2 = pCloneEFields.Clone
                                pFields = Nothing
                                ' Shapefiles get DBF-compatible fields and personal or file
                                ' geodatabases get geodatabase fields; any other workspace type is
                                ' reported as unsupported.
                                If sWorkSpace = "Shapefile" Then
                                    pFields = UsedInGP.ET_ConvertToDbfFields2((pCloneEFields2), Nothing)
                                ElseIf sWorkSpace = "PGDB" Or sWorkSpace = "FGDB" Then
                                    Dim bFCExists As Boolean = True
                                    ' The helper reports through bFCExists; when it returns True
                                    ' and sets the flag to False, the name is treated as unusable
                                    ' and validation stops.
                                    If UsedInGP.ET_DoesPGDBFeatureClassExist(aOutFCPath, bFCExists) = True Then
                                        If bFCExists = False Then
                                            pMessages.ReplaceError(i, 2, pGPParameter2Check.DisplayName & " Cannot use the name specified. Please set a different name for the output.")
                                            Exit For
                                        End If
                                    End If
                                    pFields = UsedInGP.ET_ConvertToPGDBFields2((pCloneEFields2))
                                Else
                                    'Unsupported output workspace
                                    pMessages.ReplaceError(i, 2, pGPParameter2Check.DisplayName & " Unsupported output workspace")
                                    Exit For
                                End If
                                ' If conversion returns nothing, the unconverted clone is used as
                                ' it is.
                                If pFields Is Nothing = False Then
                                    pCloneEFields2 = pFields
                                End If
                                ' Each of the five tracking fields is added only when FindField
                                ' returns -1, so repeated validation never duplicates them. For
                                ' example, an input that already has OriginalX gets only the other
                                ' four.
                                Dim FieldId As Long
                                FieldId = pCloneEFields2.FindField("ET_ID")
                                If FieldId = -1 Then
                                    Dim pFieldEdit As IFieldEdit
                                    pFieldEdit = New Field
                                    With pFieldEdit
                                        .Name = "ET_ID"
                                        .Type = esriFieldType.esriFieldTypeInteger
                                        'add to field collection
                                        pCloneEFields2.AddField(pFieldEdit)
                                    End With
                                End If

                                FieldId = pCloneEFields2.FindField("ET_Status")
                                If FieldId = -1 Then
                                    Dim pFieldEdit As IFieldEdit
                                    pFieldEdit = New Field
                                    With pFieldEdit
                                        .Name = "ET_Status"
                                        .Type = esriFieldType.esriFieldTypeString
                                        'add to field collection
                                        pCloneEFields2.AddField(pFieldEdit)
                                    End With
                                End If

                                FieldId = pCloneEFields2.FindField("OriginalX")
                                If FieldId = -1 Then
                                    Dim pFieldEdit As IFieldEdit
                                    pFieldEdit = New Field
                                    With pFieldEdit
                                        .Name = "OriginalX"
                                        .Type = esriFieldType.esriFieldTypeDouble
                                        'add to field collection
                                        pCloneEFields2.AddField(pFieldEdit)
                                    End With
                                End If

                                FieldId = pCloneEFields2.FindField("OriginalY")
                                If FieldId = -1 Then
                                    Dim pFieldEdit As IFieldEdit
                                    pFieldEdit = New Field
                                    With pFieldEdit
                                        .Name = "OriginalY"
                                        .Type = esriFieldType.esriFieldTypeDouble
                                        'add to field collection
                                        pCloneEFields2.AddField(pFieldEdit)
                                    End With
                                End If
                                FieldId = pCloneEFields2.FindField("ET_Group")
                                If FieldId = -1 Then
                                    Dim pFieldEdit As IFieldEdit
                                    pFieldEdit = New Field
                                    With pFieldEdit
                                        .Name = "ET_Group"
                                        .Type = esriFieldType.esriFieldTypeString
                                        'add to field collection
                                        pCloneEFields2.AddField(pFieldEdit)
                                    End With
                                End If
                                ' The user's output value is cloned, set to point geometry, given
                                ' the assembled fields and packed back into the parameter, so
                                ' later tools in a model can see the schema.
                                Dim pCloneGPValue As IClone
                                Dim pGpOutputfc As IGPValue
                                pCloneGPValue = pGPValue
                                pGpOutputfc = pCloneGPValue.Clone
                                pDEFeatureclass = pGpOutputfc
                                pDEFeatureclass.ShapeType = esriGeometryType.esriGeometryPoint
                                pDETable = pDEFeatureclass
                                pDETable.Fields = pCloneEFields2
                                pGpOutputfc = pDETable
                                pGPUtilities.PackGPValue(pGpOutputfc, pEnParameter2Check)
                            End If
                        End If
                    ElseIf i = 2 Then
                        ' Zero is accepted and -1 is rejected. Text that is not a number makes
                        ' CDbl throw, which the outer Catch reports as one generic error.
                        If CDbl(pGPValue.GetAsText) < 0 Then
                            pMessages.ReplaceError(i, 2, pGPParameter2Check.DisplayName & ":  Negative values are not allowed!")
                        End If
                    End If
                End If
            Next
            IGPFunction_Validate = pMessages
        Catch
            ' Messages added before the exception are kept, and one error with the "EH" prefix and
            ' the exception text is appended.
            pMessages.AddError(2, "EH " & Err.Description & " Validate")
            IGPFunction_Validate = pMessages
        End Try
    End Function
    ''' <summary>
    ''' Reads the four parameters by position, unpacking any that arrive as variables, settles
    ''' overwrite of an existing output, then delegates the actual work to the external runner.
    ''' </summary>
    Private Sub IGPFunction_Execute(ByVal paramvalues As ESRI.ArcGIS.esriSystem.IArray, ByVal trackcancel As ESRI.ArcGIS.esriSystem.ITrackCancel, ByVal envMgr As ESRI.ArcGIS.Geoprocessing.IGPEnvironmentManager, ByVal message As ESRI.ArcGIS.Geodatabase.IGPMessages) Implements ESRI.ArcGIS.Geoprocessing.IGPFunction.Execute
        Dim pFeatLayInput As IFeatureClass = Nothing
        Dim sOutFeatClass As String
        Dim dTolerance As Double
        Dim mgparam As IGPParameter
        Dim pQFilter As IQueryFilter
        Try
            pArray = paramvalues
            mgparam = pArray.Element(0)
            pGPValue = mgparam.Value
            If TypeOf (pGPValue) Is IGPVariable Then
                pGPValue = pGPUtilities.UnpackGPValue(pGPValue)
            End If
            ' Fills pFeatLayInput from the layer value; its dataset path is what is later placed
            ' in the command.
            pGPUtilities.DecodeFeatureLayer(pGPValue, pFeatLayInput, pQFilter)
            mgparam = pArray.Element(1)
            pGPValue = mgparam.Value
            If TypeOf (pGPValue) Is IGPVariable Then
                pGPValue = pGPUtilities.UnpackGPValue(pGPValue)
            End If
            sOutFeatClass = pGPValue.GetAsText()
            Dim gpSettings As IGeoProcessorSettings = envMgr
            ' An existing output is deleted before the run only when the environment allows
            ' overwriting; otherwise an error is logged and nothing runs.
            If pGPUtilities.Exists(pGPValue) = True Then
                If gpSettings.OverwriteOutput = True Then
                    message.AddWarning(sOutFeatClass & " exists. It will be overwritten")
                    pGPUtilities.Delete(pGPValue)
                Else
                    message.AddError(2, sOutFeatClass & " exists. If you want to overwrite output, please change the setting in Geoprocessing Options")
                    Exit Sub
                End If
            End If
            mgparam = pArray.Element(2)
            pGPValue = mgparam.Value
            If TypeOf (pGPValue) Is IGPVariable Then
                pGPValue = pGPUtilities.UnpackGPValue(pGPValue)
            End If
            ' The tolerance goes through Double and back to text when the command is built, so its
            ' written form follows the current culture, for example 2.5 may appear as "2,5".
            dTolerance = CDbl(pGPValue.GetAsText)
            mgparam = pArray.Element(3)
            pGPValue = mgparam.Value
            If TypeOf (pGPValue) Is IGPVariable Then
                pGPValue = pGPUtilities.UnpackGPValue(pGPValue)
            End If
            Dim sMeth As String
            sMeth = pGPValue.GetAsText
            Dim ErrHelp As String = "Check log file for details."
            Dim aGPToolName As String = "DispersePoints"
            ' Both paths are wrapped in double quotes so that spaces inside them survive, while
            ' tolerance and method are added unquoted. For example: DispersePoints "in.shp"
            ' "out.shp" 10 Random.
            Dim aInPntParam As String = """" & UsedInGP.ET_GetDatasetPath(pFeatLayInput) & """"
            Dim aOutFCParam As String = """" & sOutFeatClass & """"

            Dim aCmd As String = aGPToolName & " " & aInPntParam & " " & aOutFCParam & " " & dTolerance & " " & sMeth

            ' A False result adds an error pointing to the log; an exception anywhere instead goes
            ' to the Catch below, which uses a different message.
            Dim bRunOk As Boolean = LORBEVAN_RunVELVONO.LORBEVAN_RunFunction(aCmd)
            If bRunOk = False Then
                message.AddError(2, "Error occured in " & aGPToolName & ErrHelp)
            End If
        Catch
            ' Any exception during parameter reading, deletion or the run ends up here as one
            ' error with the exception text.
            message.AddError(2, "Disperse Points error: " & Err.Description)
        End Try
    End Sub

End Class
