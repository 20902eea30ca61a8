' Defines a geoprocessing tool that takes a point layer and passes the work of building polygons
' to an external routine. ParameterInfo defines seven parameters in a fixed order: input point
' layer, output feature class, then polygon ID, order, Z, M and link fields. Validate and Execute
' both read parameters by those positions. Validate shapes the output feature class before the
' tool runs: it sets a polygon shape type, Z and M flags, a field list converted for the target
' workspace, and an ET_ID field. Execute reads each value, deals with an output that already
' exists, joins the values into one command string and hands it to
' LORBEVAN_RunVELVONO.LORBEVAN_RunFunction. The two methods share pArray and pGPValue, so each
' overwrites what the other left there.
Imports System.Linq
Imports ESRI.ArcGIS.CatalogUI
Imports ESRI.ArcGIS.Geodatabase
Imports ESRI.ArcGIS.Geometry
Imports ESRI.ArcGIS.Geoprocessing
Imports ESRI.ArcGIS.esriSystem

Public Class LORBEVANPointsToPolygons
    Implements IGPFunction, IGPToolBackground
    ''' <summary>
    ''' Scratch slot for the most recently unpacked parameter value. The Validate loop reuses it for
    ''' every parameter, and Execute reuses it for each argument in turn, so it only ever holds the
    ''' last value read.
    ''' </summary>
    Private pGPValue As IGPValue

    ''' <summary>
    ''' Holds the parameter definitions from ParameterInfo while Validate runs, but Execute replaces
    ''' it with the runtime values. A Validate call that follows Execute on the same instance
    ''' therefore sees those runtime values instead.
    ''' </summary>
    Private pArray As IArray
    ''' <summary>
    ''' One utilities object is created per tool instance and used for every unpack, pack, decode,
    ''' exists and delete call in both Validate and Execute.
    ''' </summary>
    Private pGPUtilities As GPUtilities = New GPUtilitiesClass()

    Public Property CanRunInBackground() As Boolean Implements IGPToolBackground.CanRunInBackground
        Get
            ' The setter below discards whatever is assigned, so this property always reports what
            ' ETCommon.ET_AllowBackground returns at the time it is read.
            Return ETCommon.ET_AllowBackground()
        End Get
        Set(value As Boolean)

        End Set
    End Property
#Region "IGPFunction Members"

    Public ReadOnly Property DisplayName() As String Implements IGPFunction.DisplayName
        Get
            Return "Points To Polygons"

        End Get
    End Property

    Public ReadOnly Property FullName() As IName Implements IGPFunction.FullName
        Get
            Dim tmp As Int32 = 17
            ' The name object comes from LORBEVANUtils.CreateFunctionNames called with 17, and it
            ' is returned unchanged.
            Return LORBEVANUtils.CreateFunctionNames(tmp)
        End Get
    End Property


    Public ReadOnly Property HelpContext() As Integer Implements IGPFunction.HelpContext
        Get
            Return 1031
        End Get
    End Property

    Public ReadOnly Property HelpFile() As String Implements IGPFunction.HelpFile
        Get
            ' The help file path is built from the application's install directory, so the .chm
            ' must sit next to the running assembly.
            Return My.Application.Info.DirectoryPath & "\ETGeoWizards.chm"

        End Get
    End Property

    Public ReadOnly Property MetadataFile() As String Implements IGPFunction.MetadataFile
        Get
            Return "LORBEVANPointsToPolygons.xml"
        End Get
    End Property

    Public ReadOnly Property Name() As String Implements IGPFunction.Name
        Get
            Return "LORBEVANPointsToPolygons"
        End Get
    End Property

    Public ReadOnly Property DialogCLSID() As UID Implements IGPFunction.DialogCLSID
        Get
            ' Returning Nothing means no custom dialog class is named for this tool.
            Return Nothing
        End Get
    End Property

    Public Function GetRenderer(ByVal pParam As IGPParameter) As Object Implements IGPFunction.GetRenderer

        Return Nothing

    End Function

    Public Function IsLicensed() As Boolean Implements IGPFunction.IsLicensed
        ' No license check is made; the tool reports itself licensed in every case.
        Return True

    End Function

    Public ReadOnly Property ParameterInfo() As IArray Implements IGPFunction.ParameterInfo

        Get
            ' A new array is built on every read. Any exception during the build makes the
            ' property return Nothing instead of a partial list. Index order matters: 0 input, 1
            ' output, 2 polygon ID, 3 order, 4 Z, 5 M, 6 link.
            Try
                Dim unkUID As IUID = New UID()
                ' This one UID object is assigned as ControlCLSID to all five field parameters
                ' below.
                unkUID.Value = "{DA8EA070-AD53-11D5-A685-0008C711C8C1}"
                Dim parameters As IArray = New Array()
                Dim parameter As IGPParameterEdit = New GPParameter()
                Dim fcDomain As IGPFeatureClassDomain = New GPFeatureClassDomain()
                ' The domain accepts only point geometry, so the input picker offers only point
                ' layers.
                fcDomain.AddType(esriGeometryType.esriGeometryPoint)

                parameter.DataType = New GPFeatureLayerType()
                parameter.Domain = fcDomain
                parameter.Value = New GPFeatureLayer()
                parameter.Direction = esriGPParameterDirection.esriGPParameterDirectionInput
                parameter.DisplayName = "Input Dataset"
                parameter.Name = "input_dataset"
                parameter.Enabled = True
                parameter.ParameterType = esriGPParameterType.esriGPParameterTypeRequired
                parameters.Add(parameter)

                ' The output starts as an empty DE feature class; Validate later fills in its
                ' shape type, Z/M flags and fields.
                parameter = New GPParameter()
                parameter.DataType = New DEFeatureClassType()
                parameter.Value = New DEFeatureClass()
                parameter.Direction = esriGPParameterDirection.esriGPParameterDirectionOutput
                parameter.DisplayName = "Output Feature Class"
                parameter.Enabled = True
                parameter.Name = "out_feature_class"
                parameter.ParameterType = esriGPParameterType.esriGPParameterTypeRequired
                parameters.Add(parameter)

                parameter = New GPParameter()
                parameter.DataType = New FieldType()

                ' The polygon ID may be numeric or text, because it only has to group points that
                ' share a value.
                Dim fieldDomain As IGPFieldDomain = New GPFieldDomain()
                fieldDomain.AddType(esriFieldType.esriFieldTypeSmallInteger)
                fieldDomain.AddType(esriFieldType.esriFieldTypeInteger)
                fieldDomain.AddType(esriFieldType.esriFieldTypeSingle)
                fieldDomain.AddType(esriFieldType.esriFieldTypeDouble)
                fieldDomain.AddType(esriFieldType.esriFieldTypeString)

                parameter.Domain = fieldDomain
                parameter.Value = New Field()
                parameter.Direction = esriGPParameterDirection.esriGPParameterDirectionInput
                parameter.DisplayName = "Polygon ID field"
                parameter.Enabled = True
                ' The dependency on input_dataset makes the field list come from the chosen input
                ' layer. The same dependency is set on every field parameter.
                parameter.AddDependency("input_dataset")
                parameter.Name = "PolygonID_field"
                parameter.ParameterType = esriGPParameterType.esriGPParameterTypeRequired
                parameter.ControlCLSID = unkUID
                parameters.Add(parameter)

                ' The order field is the only field parameter without the string type; it accepts
                ' numeric types only.
                parameter = New GPParameter()
                parameter.DataType = New FieldType()


                fieldDomain = New GPFieldDomain()
                fieldDomain.AddType(esriFieldType.esriFieldTypeSmallInteger)
                fieldDomain.AddType(esriFieldType.esriFieldTypeInteger)
                fieldDomain.AddType(esriFieldType.esriFieldTypeSingle)
                fieldDomain.AddType(esriFieldType.esriFieldTypeDouble)

                parameter.Domain = fieldDomain
                parameter.Value = New Field()
                parameter.Direction = esriGPParameterDirection.esriGPParameterDirectionInput
                parameter.DisplayName = "Order field"
                parameter.Enabled = True
                parameter.AddDependency("input_dataset")
                parameter.Name = "order_field"
                ' Order, Z, M and link are optional, so at run time Execute may get empty text for
                ' any of them.
                parameter.ParameterType = esriGPParameterType.esriGPParameterTypeOptional
                parameter.ControlCLSID = unkUID
                parameters.Add(parameter)
                parameter = New GPParameter()
                parameter.DataType = New FieldType()


                fieldDomain = New GPFieldDomain()
                fieldDomain.AddType(esriFieldType.esriFieldTypeSmallInteger)
                fieldDomain.AddType(esriFieldType.esriFieldTypeInteger)
                fieldDomain.AddType(esriFieldType.esriFieldTypeSingle)
                fieldDomain.AddType(esriFieldType.esriFieldTypeDouble)
                ' Geometry type is allowed so the Shape field itself can be picked; Execute turns
                ' that choice into the literal "Features".
                fieldDomain.AddType(esriFieldType.esriFieldTypeGeometry)

                parameter.Domain = fieldDomain
                parameter.Value = New Field()
                parameter.Direction = esriGPParameterDirection.esriGPParameterDirectionInput
                parameter.DisplayName = "Z value field  (to use features Z values, select the Shape field)"
                parameter.Enabled = True
                parameter.AddDependency("input_dataset")
                parameter.Name = "Z_value_field"
                parameter.ParameterType = esriGPParameterType.esriGPParameterTypeOptional
                parameter.ControlCLSID = unkUID
                parameters.Add(parameter)
                parameter = New GPParameter()
                parameter.DataType = New FieldType()


                fieldDomain = New GPFieldDomain()
                fieldDomain.AddType(esriFieldType.esriFieldTypeSmallInteger)
                fieldDomain.AddType(esriFieldType.esriFieldTypeInteger)
                fieldDomain.AddType(esriFieldType.esriFieldTypeSingle)
                fieldDomain.AddType(esriFieldType.esriFieldTypeDouble)
                fieldDomain.AddType(esriFieldType.esriFieldTypeGeometry)

                parameter.Domain = fieldDomain
                parameter.Value = New Field()
                parameter.Direction = esriGPParameterDirection.esriGPParameterDirectionInput
                parameter.DisplayName = "M value field  (to use features M values, select the Shape field)"
                parameter.Enabled = True
                parameter.AddDependency("input_dataset")
                parameter.Name = "M_value_field"
                parameter.ParameterType = esriGPParameterType.esriGPParameterTypeOptional
                parameter.ControlCLSID = unkUID
                parameters.Add(parameter)

                parameter = New GPParameter()
                parameter.DataType = New FieldType()

                fieldDomain = New GPFieldDomain()

                fieldDomain.AddType(esriFieldType.esriFieldTypeSmallInteger)
                fieldDomain.AddType(esriFieldType.esriFieldTypeInteger)
                fieldDomain.AddType(esriFieldType.esriFieldTypeSingle)
                fieldDomain.AddType(esriFieldType.esriFieldTypeDouble)
                ' The link field accepts text as well as numbers, like the polygon ID field.
                fieldDomain.AddType(esriFieldType.esriFieldTypeString)
                parameter.Domain = fieldDomain
                parameter.Value = New Field()
                parameter.Direction = esriGPParameterDirection.esriGPParameterDirectionInput
                parameter.DisplayName = "Link field"
                parameter.Enabled = True
                parameter.AddDependency("input_dataset")
                parameter.Name = "link_field"
                parameter.ParameterType = esriGPParameterType.esriGPParameterTypeOptional
                parameter.ControlCLSID = unkUID

                parameters.Add(parameter)


                ' The array holds seven parameters, which is the count the Validate loop and
                ' Execute's fixed indices rely on.
                Return parameters

            Catch
                Return Nothing
            End Try

        End Get
    End Property

    Public Function Validate(ByVal paramvalues As IArray, ByVal updateValues As Boolean, ByVal envMgr As IGPEnvironmentManager) _
As IGPMessages Implements IGPFunction.Validate
        Dim inputDEFeatureClass As IFeatureClass = Nothing

        Dim i As Integer
        Dim felli As IFieldEdit

        Dim pFieldsAttr1 As IFieldsEdit
        Dim pFieldsAttr As IFieldsEdit
        Dim pCloneFieldsAttr As ESRI.ArcGIS.esriSystem.IClone
        Dim pCloneAttr As ESRI.ArcGIS.esriSystem.IClone
        Dim inpDEfc As IDEFeatureClass
        Dim inpDEds As IDETable

        Dim gpValue2 As IGPValue
        Dim outDEt As IDETable
        Dim outDEfc As IDEFeatureClass
        Dim t As IGPMessages = New GPMessages()
        Dim param2 As IGPParameter
        Dim in_param_inp As IGPParameter
        Dim inPath0 As String = String.Empty

        Try
            ' The definitions are filled in lazily, so the first Validate call on a new instance
            ' builds them from ParameterInfo.
            If pArray Is Nothing Then
                pArray = Me.ParameterInfo
            End If

            ' InternalValidate returns one message per parameter, in parameter order. Later
            ' ReplaceError(i, ...) calls overwrite the message for parameter i.
            t = pGPUtilities.InternalValidate(pArray, paramvalues, updateValues, True, envMgr)
            ' Parameter index 4 is read as attr1 and index 5 as attr2. attr1 is the name later
            ' tested for HasZ, and attr2 the one tested for HasM.
            param2 = DirectCast(paramvalues.[Element](4), IGPParameter)
            ' Field values are read as plain text. An empty or unset field gives text that
            ' FindField cannot match, so it yields -1.
            Dim gpvAttr1 As IGPValue = pGPUtilities.UnpackGPValue(param2)
            Dim attr1 As String = gpvAttr1.GetAsText()
            Dim param1 As IGPParameter = DirectCast(paramvalues.[Element](5), IGPParameter)
            Dim gpvAttr2 As IGPValue = pGPUtilities.UnpackGPValue(param1)
            Dim attr2 As String = gpvAttr2.GetAsText()
            ' Every parameter is visited, but only positions 0 and 1 do any work; the branches for
            ' 2 to 6 are empty.
            For i = 0 To pArray.Count - 1
                Dim gpParam As IGPParameter = DirectCast(pArray.[Element](i), IGPParameter)
                Dim paramValue As IGPParameter = DirectCast(paramvalues.[Element](i), IGPParameter)
                pGPValue = pGPUtilities.UnpackGPValue(paramValue)
                Dim gpMessage As IGPMessage = t.GetMessage(i)

                ' Empty values are skipped, so the output schema is only rebuilt once the output
                ' parameter has a value.
                If Not pGPValue.IsEmpty() Then

                    If i = 0 Then

                        ' The input path is recorded only when the dataset exists, and any
                        ' %-variables in it are expanded through ET_DecodeVars.
                        If pGPUtilities.Exists(pGPValue) Then
                            inPath0 = pGPValue.GetAsText()
                            If inPath0.Contains("%") Then
                                inPath0 = ET_Utils.ET_DecodeVars(inPath0)
                            End If
                        End If
                    ElseIf i = 1 Then
                        ' %-variables are expanded before the path is classified, so the type
                        ' check sees the real location.
                        Dim outFeatureClass3 As String = pGPValue.GetAsText()
                        If outFeatureClass3.Contains("%") Then
                            outFeatureClass3 = ET_Utils.ET_DecodeVars(outFeatureClass3)
                        End If
                        ' The type string chooses the field conversion below: "Shapefile" gives
                        ' DBF fields, "PGDB" or "FGDB" gives geodatabase fields, and any other
                        ' non-empty value is an error. An empty result skips all output work for
                        ' this pass.
                        Dim dsType As String = UsedInGP.ET_DatasourceTypeDetail(outFeatureClass3)
                        If dsType <> String.Empty Then
                            ' Only continue if the output location type is known

                            in_param_inp = DirectCast(paramvalues.[Element](0), IGPParameter)
                            Dim in_gpv_inp As IGPValue = pGPUtilities.UnpackGPValue(in_param_inp)

                            ' If the input cannot be decoded as a table, the messages gathered so
                            ' far are returned and the output value is left unchanged.
                            inpDEds = pGPUtilities.DecodeDETable(in_gpv_inp)

                            If inpDEds Is Nothing Then
                                Return t
                            End If

                            ' The cast assumes the decoded input is a feature class, which the
                            ' point-only domain on parameter 0 is meant to ensure.
                            inpDEfc = DirectCast(inpDEds, IDEFeatureClass)

                            pFieldsAttr1 = DirectCast(inpDEds.Fields, IFieldsEdit)
                            pCloneFieldsAttr = pFieldsAttr1
                            ' The fields are cloned so that adding ET_ID or converting the fields
                            ' changes only the output's copy and never the input's Fields object.
                            pFieldsAttr = DirectCast(pCloneFieldsAttr.Clone(), IFieldsEdit)

                            Dim FindFieldattr As Integer

                            ' FindField returns -1 when the name is absent. For example, choosing
                            ' Shape as the M field gives a valid index, so HasM becomes True
                            ' below.
                            FindFieldattr = pFieldsAttr.FindField(attr2)

                            Dim FindFieldz As Integer

                            FindFieldz = pFieldsAttr.FindField(attr1)
                            Dim pOutFields As IFields = Nothing
                            ' Validate output location
                            If dsType = "Shapefile" Then
                                ' Shapefile out format 

                                pOutFields = UsedInGP.ET_ConvertToDbfFields2(pFieldsAttr, Nothing)

                            ElseIf dsType = "PGDB" Or dsType = "FGDB" Then
                                Dim exists As Boolean = True
                                ' ET_DoesPGDBFeatureClassExist returns a flag and also sets exists
                                ' by reference. An error is raised only when the returned flag is
                                ' True and exists comes back False.
                                Dim not_use As Boolean = UsedInGP.ET_DoesPGDBFeatureClassExist(outFeatureClass3, exists)
                                If not_use Then
                                    If Not exists Then
                                        t.ReplaceError(i, 2, gpParam.DisplayName + " " + "Cannot use the name specified. Please set a different name for the output.")
                                        Return t
                                    End If
                                End If
                                ' Geodatabase outputs get their field list from
                                ' ET_ConvertToPGDBFields2 instead of the DBF conversion used for
                                ' shapefiles.
                                pOutFields = UsedInGP.ET_ConvertToPGDBFields2(pFieldsAttr)
                            Else
                                t.ReplaceError(i, 2, gpParam.DisplayName + " " + "Unsupported output workspace")
                                Return t
                            End If

                            ' If a converter returns Nothing, the cloned input fields are kept as
                            ' the output schema.
                            If pOutFields IsNot Nothing Then
                                pFieldsAttr = pOutFields
                            End If

                            ' ET_ID is added as an Integer field only when it is absent, so the
                            ' converted schema never ends up with two copies of it.
                            Dim et_idAttr As Int64 = pFieldsAttr.FindField("ET_ID")
                            If et_idAttr = -1 Then
                                ' Add the ET_ID field if it is missing
                                felli = New Field
                                felli.Name = "ET_ID"
                                felli.Type = esriFieldType.esriFieldTypeInteger
                                pFieldsAttr.AddField(felli)
                            End If

                            ' The output value is cloned, so the shape and field edits go into a
                            ' new object that is then packed back into the parameter.
                            pCloneAttr = pGPValue
                            gpValue2 = DirectCast(pCloneAttr.Clone(), IGPValue)

                            outDEfc = DirectCast(gpValue2, IDEFeatureClass)
                            ' The output is always polygon, whatever the input geometry type.
                            outDEfc.ShapeType = esriGeometryType.esriGeometryPolygon
                            ' Z support follows whether the Z field name was found in the input
                            ' fields, not whether the input itself has Z values.
                            If FindFieldz <> -1 Then
                                outDEfc.HasZ = True
                            Else
                                outDEfc.HasZ = False
                            End If
                            If FindFieldattr <> -1 Then
                                outDEfc.HasM = True
                            Else
                                outDEfc.HasM = False
                            End If
                            ' The fields are set through the IDETable view of the same cloned
                            ' object.
                            outDEt = outDEfc
                            outDEt.Fields = pFieldsAttr
                            gpValue2 = outDEt
                            ' Packing writes the altered schema back into paramValue, so the tool
                            ' dialog and later steps see the polygon output description.
                            pGPUtilities.PackGPValue(gpValue2, paramValue)
                        End If
                    ElseIf i = 2 Then
                    ElseIf i = 3 Then
                    ElseIf i = 4 Then
                    ElseIf i = 5 Then
                    ElseIf i = 6 Then
                    End If
                Else

                End If
            Next
            Return t

        Catch
            ' Any exception becomes one error message tagged "Validate", and the messages gathered
            ' up to that point are still returned.
            t.AddError(2, "EH " & Err.Description & " Validate")
            Return t

        End Try

    End Function

    Public Sub Execute(ByVal paramvalues As IArray, ByVal trackcancel As ITrackCancel, ByVal envMgr As IGPEnvironmentManager, ByVal message As IGPMessages) Implements IGPFunction.Execute
        Dim inFeatureClass As IFeatureClass = Nothing
        Dim param As IGPParameter
        Dim orderField As String = String.Empty
        Dim polygonIdField As String = String.Empty
        Dim linkField As String = String.Empty
        Dim zField As String = String.Empty
        Dim mField As String = String.Empty

        Try
            ' From here on, pArray holds the runtime values, and each argument is read by the
            ' fixed position set in ParameterInfo.
            pArray = DirectCast(paramvalues, IArray)

            'Set input featureClass            

            param = DirectCast(pArray.[Element](0), IGPParameter)

            pGPValue = param.Value

            ' Values supplied as variables are unpacked to their underlying value before use. Each
            ' parameter read below repeats this step.
            If TypeOf pGPValue Is IGPVariable Then
                pGPValue = pGPUtilities.UnpackGPValue(pGPValue)
            End If

            Dim queryFilter As IQueryFilter = Nothing
            ' DecodeFeatureLayer fills inFeatureClass by reference; the later FindField calls and
            ' the dataset path lookup depend on it.
            pGPUtilities.DecodeFeatureLayer(pGPValue, inFeatureClass, queryFilter)

            param = DirectCast(pArray.[Element](1), IGPParameter)
            ' Output feature class path
            pGPValue = param.Value

            If TypeOf pGPValue Is IGPVariable Then
                pGPValue = pGPUtilities.UnpackGPValue(pGPValue)
            End If
            Dim outputShapepath As String = pGPValue.GetAsText()

            Dim geoprocessorsettings As IGeoProcessorSettings = DirectCast(envMgr, IGeoProcessorSettings)

            ' If the output exists and overwriting is on, it is deleted with a warning. If
            ' overwriting is off, an error is added and the method returns before the external
            ' call.
            If pGPUtilities.Exists(pGPValue) Then
                If geoprocessorsettings.OverwriteOutput Then
                    message.AddWarning(outputShapepath + " " + "exists. It will be overwritten")
                    pGPUtilities.Delete(pGPValue)
                Else
                    message.AddError(2, outputShapepath + " " + "exists. If you want to overwrite output, please change the setting in Geoprocessing Options")
                    Return
                End If
            End If

            param = DirectCast(pArray.[Element](2), IGPParameter)
            pGPValue = param.Value
            If TypeOf pGPValue Is IGPVariable Then
                pGPValue = pGPUtilities.UnpackGPValue(pGPValue)
            End If

            ' The polygon ID is required, so its text is expected to be a field name.
            polygonIdField = pGPValue.GetAsText()

            param = DirectCast(pArray.[Element](3), IGPParameter)
            pGPValue = param.Value
            If TypeOf pGPValue Is IGPVariable Then
                pGPValue = pGPUtilities.UnpackGPValue(pGPValue)
            End If

            orderField = pGPValue.GetAsText()

            param = DirectCast(pArray.[Element](4), IGPParameter)
            pGPValue = param.Value
            If TypeOf pGPValue Is IGPVariable Then
                pGPValue = pGPUtilities.UnpackGPValue(pGPValue)
            End If
            zField = pGPValue.GetAsText()

            ' If the chosen Z field is a geometry field, such as Shape, its name is replaced by
            ' "Features". A name that is not found, including empty text, is passed on unchanged.
            Dim findField As Integer = inFeatureClass.FindField(zField)
            If findField <> -1 Then
                ' Find the field and check the type
                Dim pField As IField = inFeatureClass.Fields.Field(findField)
                If pField.Type = esriFieldType.esriFieldTypeGeometry Then
                    ' Set the field to feature for value
                    zField = "Features"
                End If
            End If


            param = DirectCast(pArray.[Element](5), IGPParameter)
            pGPValue = param.Value
            If TypeOf pGPValue Is IGPVariable Then
                pGPValue = pGPUtilities.UnpackGPValue(pGPValue)
            End If
            mField = pGPValue.GetAsText()

            ' The M field gets the same treatment as Z: choosing the Shape field sends "Features"
            ' in its place.
            Dim mFindField As Integer = inFeatureClass.FindField(mField)
            If mFindField <> -1 Then
                ' Find the field and check the type
                Dim pField As IField = inFeatureClass.Fields.Field(mFindField)
                If pField.Type = esriFieldType.esriFieldTypeGeometry Then
                    ' Set the field to feature for value
                    mField = "Features"
                End If
            End If

            param = DirectCast(pArray.[Element](6), IGPParameter)
            pGPValue = param.Value
            If TypeOf pGPValue Is IGPVariable Then
                pGPValue = pGPUtilities.UnpackGPValue(pGPValue)
            End If

            ' The link field is optional, so this text may be empty; it is still passed as an
            ' argument, in quotes.
            linkField = pGPValue.GetAsText()

            Dim log_description As String = "Check log file for details."

            Dim funName As String = "PointsToPolygons"
            ' Every argument except the polygon ID is wrapped in double quotes, so paths and empty
            ' optional values stay as separate arguments.
            Dim s1 As String = """" + UsedInGP.ET_GetDatasetPath(inFeatureClass) + """"    ' InputShapePath
            Dim s2 As String = """" + outputShapepath + """"  ' outputPath
            Dim s4 As String = """" + orderField + """"
            Dim s5 As String = """" + zField + """"
            Dim s6 As String = """" + mField + """"
            Dim s7 As String = """" + linkField + """"

            ' Example: input C:\d\pts.shp, output C:\d\poly.shp, polygon ID PID, no order field, Z
            ' from Shape, no M and no link give: PointsToPolygons "C:\d\pts.shp" "C:\d\poly.shp"
            ' PID "" "Features" "" "".
            Dim scall As String = funName + " " + s1 + " " + s2 + " " + polygonIdField + " " + s4 + " " + s5 + " " + s6 + " " + s7

            ' The external runner does the work described by the command string and reports only
            ' success or failure.
            Dim ret As Boolean = LORBEVAN_RunVELVONO.LORBEVAN_RunFunction(scall)

            ' The inline If yields True only when ret is False, so an error is added only on a
            ' failed run.
            If If((ret = False), True, False) Then
                message.AddError(2, "Error occured in " & funName & log_description)
            End If


        Catch
            ' Any exception while reading parameters or running the command becomes a tool error
            ' message instead of propagating to the caller.
            message.AddError(2, "Point To Polygon  error: " & Err.Description)

        End Try

    End Sub

#End Region

End Class
