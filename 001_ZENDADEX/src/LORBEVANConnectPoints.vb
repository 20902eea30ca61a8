' Defines a geoprocessing tool that takes a point feature layer and produces a polyline output
' feature class, with an optional cutoff distance, an optional maximum point count and an optional
' duplicate-links flag. ParameterInfo defines five parameters in a fixed order, and both Validate
' and Execute read them by position. For the output, Validate builds a preview schema: the input's
' fields are cloned, converted for the target workspace, extended with seven ET_ fields and given
' polyline shape. Execute reads the same positions, applies the overwrite setting and joins the
' inputs into one argument string for LORBEVAN_RunVELVONO.LORBEVAN_RunFunction. The pArray field
' is shared: Validate fills it from ParameterInfo when it is Nothing, and Execute replaces it with
' the runtime values.
Imports ESRI.ArcGIS.ADF
Imports ESRI.ArcGIS.Geodatabase
Imports ESRI.ArcGIS.DataSourcesFile
Imports ESRI.ArcGIS.esriSystem
Imports ESRI.ArcGIS.CatalogUI
Imports ESRI.ArcGIS.Geometry
Imports ESRI.ArcGIS.Geoprocessing


Public Class LORBEVANConnectPoints
    Implements IGPFunction

#Region "properties"
    ''' <summary>
    ''' Scratch value reused by Validate and Execute for whichever parameter is being read, so after
    ''' any call it only holds the last parameter touched.
    ''' </summary>
    Private pGPValue As IGPValue
    ''' <summary>
    ''' Holds the parameter definitions when set by Validate and the runtime values when set by
    ''' Execute; both index it from 0 to 4 in the order ParameterInfo adds them.
    ''' </summary>
    Private pArray As IArray
    ' The GPUtilities object contains functions to unpack GPValues and other
    '  functionality you'll find helpful in geoprocessing
    Private pGPUtilities As GPUtilities = New GPUtilitiesClass

#End Region

#Region "IGPFunction Implementations"

    Private ReadOnly Property DisplayName() As String Implements IGPFunction.DisplayName
        Get
            'Return the function name here -- this is what user's will see in the Geoprocessing Dialog
            Return "Connect Points"
        End Get
    End Property

    Private ReadOnly Property FullName() As ESRI.ArcGIS.esriSystem.IName Implements IGPFunction.FullName
        Get
            'Return the ET Function name 
            Dim functionId As Integer = 82
            ' The name object comes from LORBEVANUtils.CreateFunctionNames for this id and is cast
            ' to IName, so the cast throws if that call returns something that does not implement
            ' IName.
            Return CType(LORBEVANUtils.CreateFunctionNames(functionId), IName)
        End Get
    End Property

    Private ReadOnly Property HelpContext() As Integer Implements IGPFunction.HelpContext
        Get
            ' Return the Help Context ID
            Return 1022
        End Get
    End Property

    Private ReadOnly Property HelpFile() As String Implements IGPFunction.HelpFile
        Get
            'Return a complete, valid path to any additional help for function
            Return My.Application.Info.DirectoryPath & "\ETGeoWizards.chm"

        End Get
    End Property

    Private ReadOnly Property MetadataFile() As String Implements IGPFunction.MetadataFile
        Get
            'Return the name of the metadata xml file installed to Desktop10.X\Metadata\Task
            Return "LORBEVANConnectPoints.xml"
        End Get
    End Property

    Private ReadOnly Property Name() As String Implements IGPFunction.Name
        Get
            'Return the name of this function (must match Class name)
            Return "LORBEVANConnectPoints"
        End Get
    End Property

    Private ReadOnly Property DialogCLSID() As ESRI.ArcGIS.esriSystem.UID Implements IGPFunction.DialogCLSID
        Get
            'Return nothing to use the dynamically generated ArcGIS Desktop dialog
            Return Nothing
        End Get
    End Property

    Private Function GetRenderer(ByVal pParam As ESRI.ArcGIS.Geoprocessing.IGPParameter) As Object Implements ESRI.ArcGIS.Geoprocessing.IGPFunction.GetRenderer
        Return Nothing
    End Function

    Private Function IsLicensed() As Boolean Implements IGPFunction.IsLicensed
        ' No license check is made, so the tool is reported as licensed in every case.
        Return True

    End Function

    Private ReadOnly Property ParameterInfo() As ESRI.ArcGIS.esriSystem.IArray Implements IGPFunction.ParameterInfo

        Get
            Try
                ' Parameters are added in a fixed order that Validate and Execute read by
                ' position: 0 input, 1 output, 2 cutoff, 3 max points, 4 duplicate flag.
                ' Reordering or inserting here needs matching index changes in both methods.
                Dim [paramArray] As IArray = New ArrayClass

                'Add InputLayer feature layer parameter
                Dim dom As IGPFeatureClassDomain
                Dim param As IGPParameterEdit = New GPParameterClass
                dom = New GPFeatureClassDomainClass
                ' The domain limits the input layer to point geometry, so line or polygon layers
                ' fail standard validation.
                dom.AddType(esriGeometryType.esriGeometryPoint)
                param.DataType = New GPFeatureLayerType
                param.Domain = CType(dom, IGPDomain)
                param.Value = New GPFeatureLayer
                param.Direction = esriGPParameterDirection.esriGPParameterDirectionInput
                param.DisplayName = "Input Dataset"
                param.Name = "input_dataset"
                param.Enabled = True
                param.ParameterType = esriGPParameterType.esriGPParameterTypeRequired
                [paramArray].Add(param)

                'Add Output parameter
                param = New GPParameterClass
                ' The output is declared as a feature class. Validate later replaces its value
                ' with a polyline schema derived from the input.
                param.DataType = New DEFeatureClassType
                param.Value = New DEFeatureClass
                param.Direction = esriGPParameterDirection.esriGPParameterDirectionOutput
                param.DisplayName = "Output Feature Class"
                param.Enabled = True
                param.Name = "out_feature_class"
                param.ParameterType = esriGPParameterType.esriGPParameterTypeRequired
                [paramArray].Add(param)


                'Add maximum distance parameter.
                param = New GPParameterClass
                param.DataType = New GPDoubleType
                param.Value = New GPDouble
                param.Direction = esriGPParameterDirection.esriGPParameterDirectionInput
                param.DisplayName = "Cutoff distance"
                param.Enabled = True
                param.Name = "cutoff_distance"
                ' The cutoff and max points parameters are optional. Execute substitutes 0 for the
                ' cutoff and 1 for max points when their text is not numeric.
                param.ParameterType = esriGPParameterType.esriGPParameterTypeOptional
                [paramArray].Add(param)

                'Max_number_of_points_connect
                param = New GPParameterClass
                param.DataType = New GPLongType
                param.Value = New GPLong
                param.Direction = esriGPParameterDirection.esriGPParameterDirectionInput
                param.DisplayName = "Max number points to connect."
                param.Enabled = True
                param.Name = "max_points"
                param.ParameterType = esriGPParameterType.esriGPParameterTypeOptional
                [paramArray].Add(param)

                'Add duplicate lines parameter.
                param = New GPParameterClass
                param.DataType = New GPBooleanType
                param.Value = New GPBoolean
                param.Direction = esriGPParameterDirection.esriGPParameterDirectionInput
                param.DisplayName = "Add duplicate links"
                param.Enabled = True
                param.Name = "add_duplicate_links"
                param.ParameterType = esriGPParameterType.esriGPParameterTypeOptional
                [paramArray].Add(param)

                'normal return (not error condition)
                Return [paramArray]
            Catch
                ' Any exception while building the definitions returns Nothing instead of a
                ' partial list.
                Return Nothing
            End Try
        End Get
    End Property

    Private Function Validate(ByVal paramvalues As ESRI.ArcGIS.esriSystem.IArray, ByVal updateValues As Boolean, ByVal envMgr As ESRI.ArcGIS.Geoprocessing.IGPEnvironmentManager) As ESRI.ArcGIS.Geodatabase.IGPMessages Implements IGPFunction.Validate
        ' Replaced right away by the messages from InternalValidate. ReplaceError below addresses
        ' messages by parameter index i, so message i belongs to parameter i.
        Dim pMessages As IGPMessages = New GPMessagesClass
        Dim i As Integer
        Dim pGpMessage As IGPMessage
        Try

            'If pArray is empty, this is probably being called from desktop and Parameter Info haven't been built
            If pArray Is Nothing Then pArray = Me.ParameterInfo

            'All parameters should validate												
            pMessages = pGPUtilities.InternalValidate(pArray, paramvalues, updateValues, True, envMgr)

            'Here is where you'll want to add any other custom validation code you may want
            'to handle yourself besides those provided by Internal validate.  
            ' You can replace errors generated by the InternalValidate function with your own custom
            ' error message using the pMessages.ReplaceError method

            For i = 0 To pArray.Count - 1

                ' Get argument i from the paramvalues array of values passed in by the User, ArcCatalog or Runtime
                Dim pParam As IGPParameter
                Dim pGpParam As IGPParameter
                pParam = CType(pArray.Element(i), IGPParameter)

                ' paramvalues is read with the same index as pArray, so both arrays must have the
                ' same order and at least as many elements.
                pGpParam = CType(paramvalues.Element(i), IGPParameter)

                pGPValue = pGPUtilities.UnpackGPValue(pGpParam)


                pGpMessage = pMessages.GetMessage(i)


                ' Empty values skip every custom check, so an optional parameter left blank gets
                ' no extra message here.
                If Not pGPValue.IsEmpty Then

                    If i = 0 Then
                        If pGPUtilities.Exists(pGPValue) Then
                            Dim OutputLayerValue As String
                            OutputLayerValue = pGPValue.GetAsText
                            'decode variables
                            'If the parameter is set by using a model variable then its value need to be decoded
                            If OutputLayerValue.Contains("%") Then
                                OutputLayerValue = ET_Utils.ET_DecodeVars(OutputLayerValue)

                            End If

                        End If
                    ElseIf i = 1 Then

                        ' Index 1 is the output. Its text decides the workspace type and drives
                        ' the preview schema.
                        Dim OutputFCName As String
                        Dim OutputFCDatasourceType As String
                        'decode variables
                        OutputFCName = pGPValue.GetAsText
                        ' Values that come from model variables contain "%" and are passed through
                        ' ET_DecodeVars before use. A name without "%" is used as typed.
                        If OutputFCName.Contains("%") Then
                            OutputFCName = ET_Utils.ET_DecodeVars(OutputFCName)

                        End If

                        ' The returned type picks the field conversion. "Shapefile", "PGDB" and
                        ' "FGDB" are handled below, any other non-empty value is reported as
                        ' unsupported, and an empty string skips the schema step entirely.
                        OutputFCDatasourceType = UsedInGP.ET_DatasourceTypeDetail(OutputFCName)

                        If OutputFCDatasourceType <> "" Then
                            Dim pGpParam1 As IGPParameter
                            ' The output schema depends on the input, so parameter 0 is read again
                            ' here while the loop is at index 1.
                            pGpParam1 = CType(paramvalues.Element(0), IGPParameter)
                            Dim pGpVal As IGPValue

                            pGpVal = pGPUtilities.UnpackGPValue(pGpParam1)
                            Dim InputFeatureClass As IDETable = pGPUtilities.DecodeDETable(pGpVal)

                            'if you don't check for Nothing, you'll get an InvalidCastException if the object can't be cast to a DETable
                            If InputFeatureClass Is Nothing Then Return pMessages

                            Dim inputAsFeatureClass As IDEFeatureClass = CType(InputFeatureClass, IDEFeatureClass)

                            Dim fieldsEdit1 As IFieldsEdit
                            fieldsEdit1 = CType(InputFeatureClass.Fields, IFieldsEdit)
                            Dim cloneFields1 As IClone = fieldsEdit1
                            ' The field collection is cloned so that adding ET_ fields below does
                            ' not change the input dataset's own fields.
                            Dim fieldsEdit As IFieldsEdit = CType(cloneFields1.Clone, IFieldsEdit)

                            Dim fixedFields As IFields = Nothing

                            If OutputFCDatasourceType = "Shapefile" Then
                                ' Shapefile output gets its fields converted for a dBASE table
                                ' before the ET_ fields are added.
                                fixedFields = UsedInGP.ET_ConvertToDbfFields2(CType(fieldsEdit, IFields), Nothing)
                            ElseIf OutputFCDatasourceType = "PGDB" Or OutputFCDatasourceType = "FGDB" Then
                                Dim newFCExists As Boolean = True
                                ' The call reports through its ByRef flag. When the call returns
                                ' True and the flag comes back False, the name is rejected and
                                ' validation stops with that error at the output's position.
                                If UsedInGP.ET_DoesPGDBFeatureClassExist(OutputFCName, newFCExists) Then
                                    If newFCExists = False Then
                                        pMessages.ReplaceError(i, 2, pParam.DisplayName & " Cannot use the name specified. Please set a different name for the output.")
                                        Return pMessages
                                    End If
                                End If
                                ' Personal and file geodatabase outputs share one conversion path.
                                fixedFields = UsedInGP.ET_ConvertToPGDBFields2(CType(fieldsEdit, IFields))
                            Else
                                pMessages.ReplaceError(i, 2, pParam.DisplayName & " Unsupported output workspace")
                                Return pMessages
                            End If

                            ' If the conversion returns Nothing, the cloned, unconverted fields
                            ' are kept.
                            If fixedFields IsNot Nothing Then
                                fieldsEdit = CType(fixedFields, IFieldsEdit)
                            End If

                            Dim Index As Long
                            Dim field As IFieldEdit
                            ' Each ET_ field is added only when FindField returns -1. Repeated
                            ' validation, or an input that already has a field with that name,
                            ' therefore never produces a duplicate, and an existing field keeps
                            ' its own type.
                            Index = fieldsEdit.FindField("ET_From")

                            If Index = -1 Then
                                field = New Field
                                field.Name = "ET_From"
                                ' ET_From and ET_To are integer fields. The five fields added
                                ' after them are doubles.
                                field.Type = esriFieldType.esriFieldTypeInteger
                                fieldsEdit.AddField(field)
                            End If

                            Index = fieldsEdit.FindField("ET_To")

                            If Index = -1 Then
                                field = New Field
                                field.Name = "ET_To"
                                field.Type = esriFieldType.esriFieldTypeInteger
                                fieldsEdit.AddField(field)
                            End If

                            Index = fieldsEdit.FindField("ET_Length")
                            If Index = -1 Then
                                field = New Field
                                field.Name = "ET_Length"
                                field.Type = esriFieldType.esriFieldTypeDouble
                                fieldsEdit.AddField(field)
                            End If


                            Index = fieldsEdit.FindField("ET_Angle")
                            If Index = -1 Then
                                field = New Field
                                field.Name = "ET_Angle"

                                field.Type = esriFieldType.esriFieldTypeDouble
                                fieldsEdit.AddField(field)
                            End If

                            Index = fieldsEdit.FindField("ET_Dist3D")
                            If Index = -1 Then
                                field = New Field
                                field.Name = "ET_Dist3D"

                                field.Type = esriFieldType.esriFieldTypeDouble
                                fieldsEdit.AddField(field)
                            End If


                            Index = fieldsEdit.FindField("ET_Slope")
                            If Index = -1 Then
                                field = New Field
                                field.Name = "ET_Slope"

                                field.Type = esriFieldType.esriFieldTypeDouble
                                fieldsEdit.AddField(field)
                            End If

                            Index = fieldsEdit.FindField("ET_DeltaZ")
                            If Index = -1 Then
                                field = New Field
                                field.Name = "ET_DeltaZ"

                                field.Type = esriFieldType.esriFieldTypeDouble
                                fieldsEdit.AddField(field)
                            End If

                            Dim cloneInput As IClone
                            ' The clone is taken from the current output value at index 1, not
                            ' from the input, so the output keeps its path while its shape type
                            ' and fields are replaced.
                            cloneInput = CType(pGPValue, IClone)
                            Dim pOutVal As IGPValue
                            pOutVal = CType(cloneInput.Clone, IGPValue)

                            Dim InputDEFc As IDEFeatureClass
                            InputDEFc = CType(pOutVal, IDEFeatureClass) 'pOutVal is output now

                            ' Input is points but the output schema is polyline, so models see
                            ' line geometry before Execute runs.
                            InputDEFc.ShapeType = esriGeometryType.esriGeometryPolyline
                            Dim InputDETable As IDETable
                            InputDETable = CType(InputDEFc, IDETable)
                            InputDETable.Fields = fieldsEdit

                            pOutVal = CType(InputDETable, IGPValue)

                            ' PackGPValue writes the rebuilt schema back into the output element
                            ' of paramvalues, which is what lets downstream model tools see the
                            ' new fields.
                            pGPUtilities.PackGPValue(pOutVal, pGpParam)

                        End If
                    ElseIf i = 2 Then

                        ' Only negative cutoffs are rejected. For example, -5 gets the error and 0
                        ' passes. A non-numeric text makes CDbl throw, which is caught below.
                        If CDbl(pGPValue.GetAsText) < 0 Then
                            pMessages.ReplaceError(i, 2, pParam.DisplayName & ":  Negative values are not allowed!")
                        End If

                    End If

                End If
            Next
            'send the cross-validating warnings/error errors
            Return pMessages
        Catch
            ' Any exception inside validation becomes an error message carrying Err.Description
            ' instead of propagating to the framework.
            pMessages.AddError(2, "EH " & Err.Description & " Validate")
            Return pMessages
        End Try
    End Function

    ''' <summary>
    ''' All inputs are read and turned into one argument string for LORBEVAN_RunVELVONO. The work itself
    ''' happens in that call.
    ''' </summary>
    Private Sub Execute(ByVal paramvalues As ESRI.ArcGIS.esriSystem.IArray, ByVal trackcancel As ESRI.ArcGIS.esriSystem.ITrackCancel, ByVal envMgr As ESRI.ArcGIS.Geoprocessing.IGPEnvironmentManager, ByVal message As ESRI.ArcGIS.Geodatabase.IGPMessages) Implements IGPFunction.Execute
        Dim pFC As IFeatureClass = Nothing
        Try
            ' From here on pArray holds runtime values, and it is read by position just as in
            ' Validate.
            pArray = paramvalues

            Dim pParam As IGPParameter = CType(pArray.Element(0), IGPParameter)
            pGPValue = pParam.Value
            ' Values set through model variables arrive as IGPVariable and are unpacked to their
            ' wrapped value. Other values are used as they are.
            If TypeOf pGPValue Is IGPVariable Then
                pGPValue = pGPUtilities.UnpackGPValue(pGPValue)
            End If

            ' pFC is filled from the layer value. Its dataset path becomes the first file argument
            ' of the command string.
            pGPUtilities.DecodeFeatureLayer(pGPValue, pFC, Nothing)
            pParam = CType(pArray.Element(1), IGPParameter)
            pGPValue = pParam.Value
            If TypeOf pGPValue Is IGPVariable Then
                pGPValue = pGPUtilities.UnpackGPValue(pGPValue)
            End If

            Dim pOutName As String = pGPValue.GetAsText
            Dim pGpSetting As IGeoProcessorSettings = CType(envMgr, IGeoProcessorSettings)
            ' An existing output is deleted with a warning only when the Overwrite Output setting
            ' is on. Otherwise an error is added and the method returns before anything runs.
            If pGPUtilities.Exists(pGPValue) = True Then
                If pGpSetting.OverwriteOutput = True Then
                    message.AddWarning(pOutName & " exists. It will be overwritten")
                    pGPUtilities.Delete(pGPValue)
                Else
                    message.AddError(2, pOutName & " exists. If you want to overwrite output, please change the setting in Geoprocessing Options")
                    Exit Sub
                End If
            End If

            Dim cutoff_dist As Double
            pParam = CType(pArray.Element(2), IGPParameter)
            pGPValue = pParam.Value
            If TypeOf pGPValue Is IGPVariable Then
                pGPValue = pGPUtilities.UnpackGPValue(pGPValue)
            End If

            ' A blank or non-numeric cutoff becomes 0. For example, "250" gives 250.0 and "" gives
            ' 0.
            If IsNumeric(pGPValue.GetAsText) = True Then
                cutoff_dist = CDbl(pGPValue.GetAsText)
            Else
                cutoff_dist = 0
            End If

            Dim max_points As Integer
            pParam = CType(pArray.Element(3), IGPParameter)
            pGPValue = pParam.Value
            If TypeOf pGPValue Is IGPVariable Then
                pGPValue = pGPUtilities.UnpackGPValue(pGPValue)
            End If

            If IsNumeric(pGPValue.GetAsText) = True Then
                ' CInt rounds fractional text to the nearest even integer, so "2.5" becomes 2 and
                ' "3.5" becomes 4. Blank or non-numeric text falls back to 1.
                max_points = CInt(pGPValue.GetAsText)
            Else
                max_points = 1
            End If

            pParam = CType(pArray.Element(4), IGPParameter)
            pGPValue = pParam.Value
            If TypeOf pGPValue Is IGPVariable Then
                pGPValue = pGPUtilities.UnpackGPValue(pGPValue)
            End If
            Dim pGpBoolean As IGPBoolean
            ' The flag is read through IGPBoolean, and its Value is written into the argument
            ' string as True or False.
            pGpBoolean = CType(pGPValue, IGPBoolean)
            Dim IsAddDupLinks As Boolean = pGpBoolean.Value

            Dim ErrMsg As String = "Check log file for details."
            'prepare parameters and call LORBEVAN_RunVELVONO to run
            Dim LORBEVANName As String = "ConnectPoints"
            ' Both paths are wrapped in double quotes so that spaces in a path do not split the
            ' space-separated argument string.
            Dim inputFC As String = """" & UsedInGP.ET_GetDatasetPath(pFC) & """"
            Dim outputFC As String = """" & pOutName & """"
            ' Max points comes before the cutoff, the reverse of the parameter order. For example,
            ' input C:\data\pts.shp, output C:\out\links.shp, max points 3, cutoff 100 and the
            ' flag on give: ConnectPoints "C:\data\pts.shp" "C:\out\links.shp" 3 100 True.
            Dim ParsString As String = LORBEVANName & " " & inputFC & " " & outputFC & " " & CStr(max_points) & " " & _
                                       CStr(cutoff_dist) & " " & CStr(IsAddDupLinks)

            ' A False result is reported as an error. Details are only in the log that
            ' LORBEVAN_RunFunction writes.
            If LORBEVAN_RunVELVONO.LORBEVAN_RunFunction(ParsString) = False Then
                message.AddError(2, "Error occured in " & LORBEVANName & ErrMsg)
            End If
        Catch
            ' Any exception during parameter reading or the run becomes an error message with
            ' Err.Description, so the framework sees a failed run rather than an unhandled
            ' exception.
            message.AddError(2, "Connect Points error: " & Err.Description)
        End Try
    End Sub

#End Region

End Class
