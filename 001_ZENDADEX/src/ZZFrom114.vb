''' <summary>
''' Helper routines for ArcGIS feature classes: they add attribute and spatial indexes to
''' shapefiles, classify a data source by its workspace type, map field types to names, check a
''' proposed field set against a target workspace, and mark duplicate attribute values. Both index
''' routines run only when ET_GetFCDatasourceType returns "Shapefile". ET_CheckFieldDefs builds a
''' field collection from a dictionary, opens the target through ET_GetWorkspaceFromString and
''' passes both to ET_CheckFields, which uses ReturnFieldErrorText to describe the first problem
''' found. In the two check functions True means failure and False means the fields passed.
''' ET_MarkDuplicates2 edits rows in place through an update cursor and releases the cursor in
''' Finally.
''' </summary>
Module ZZFrom114

    Friend Function ET_AddAttributeIndex(pFeatureClass As ESRI.ArcGIS.Geodatabase.IFeatureClass, sFieldName As String, bUnique As Boolean, bAscending As Boolean) As Boolean

        Try

            ' Any feature class in a file-system workspace counts as a shapefile here. If
            ' ET_GetFCDatasourceType fails it returns Nothing, which also differs from
            ' "Shapefile", so the call is refused.
            If ET_GetFCDatasourceType(pFeatureClass) <> "Shapefile" Then
                Call ETLogs.ETO_WriteLogEntry("The target dataset is not a Shapefile", "ET_AddAttributeIndex", True)
                Return False
            End If

            Dim pFlds As ESRI.ArcGIS.Geodatabase.IFields
            ' A one-field Fields collection serves as the index key. FieldCount must be set before
            ' Field(0) can be assigned.
            pFlds = New ESRI.ArcGIS.Geodatabase.Fields

            Dim pFldsEdit As ESRI.ArcGIS.Geodatabase.IFieldsEdit
            pFldsEdit = pFlds
            pFldsEdit.FieldCount = 1

            Dim lFldIndex As Integer
            lFldIndex = pFeatureClass.FindField(sFieldName)

            If lFldIndex = -1 Then
                Call ETLogs.ETO_WriteLogEntry("Field not found", "ET_AddAttributeIndex", True)
                Return False
            End If

            Dim pFld As ESRI.ArcGIS.Geodatabase.IField
            ' The field object comes from the feature class itself, so the index refers to the
            ' existing column rather than to a new definition.
            pFld = pFeatureClass.Fields.Field(lFldIndex)
            pFldsEdit.Field(0) = pFld

            Dim pIdx As ESRI.ArcGIS.Geodatabase.IIndex
            pIdx = New ESRI.ArcGIS.Geodatabase.Index

            Dim pIdxEdit As ESRI.ArcGIS.Geodatabase.IIndexEdit
            pIdxEdit = pIdx
            With pIdxEdit
                .Fields = pFlds
                .IsUnique = bUnique
                .IsAscending = bAscending
            End With

            ' Any exception raised by AddIndex goes to the Catch, which logs Err.Description (the
            ' same error as ex) with the version string and returns False.
            pFeatureClass.AddIndex(pIdx)

            Return True
        Catch ex As Exception
            Call ETLogs.ETO_WriteLogEntry(Err.Description & ETCommon.ETO_GetVerString(), "ET_AddAttributeIndex", False)
            Return False
        End Try

    End Function

    ''' <summary>
    ''' Unlike ET_AddAttributeIndex, a failed precondition is reported through the ByRef sMessage
    ''' and is not logged; only exceptions reach the log.
    ''' </summary>
    Friend Function ET_AddSpatialIndex(pFeatureClass As ESRI.ArcGIS.Geodatabase.IFeatureClass, Optional ByRef sMessage As String = "") As Boolean

        Try

            If ET_GetFCDatasourceType(pFeatureClass) <> "Shapefile" Then
                sMessage = "The target dataset is not a Shapefile"
                Return False
            End If

            Dim sShapeFld As String
            sShapeFld = pFeatureClass.ShapeFieldName

            Dim pFlds As ESRI.ArcGIS.Geodatabase.IFields
            pFlds = New ESRI.ArcGIS.Geodatabase.Fields

            Dim pFldsEdit As ESRI.ArcGIS.Geodatabase.IFieldsEdit
            pFldsEdit = pFlds
            pFldsEdit.FieldCount = 1

            Dim lFldIndex As Integer
            ' The geometry column is located by the name the feature class reports as its shape
            ' field, so the index is built on the shape column.
            lFldIndex = pFeatureClass.FindField(sShapeFld)

            If lFldIndex = -1 Then
                sMessage = "Field not found"
                Return False
            End If

            Dim pFld As ESRI.ArcGIS.Geodatabase.IField
            pFld = pFeatureClass.Fields.Field(lFldIndex)
            pFldsEdit.Field(0) = pFld

            Dim pIdx As ESRI.ArcGIS.Geodatabase.IIndex
            pIdx = New ESRI.ArcGIS.Geodatabase.Index

            Dim pIdxEdit As ESRI.ArcGIS.Geodatabase.IIndexEdit
            pIdxEdit = pIdx
            ' Only Fields is set, so IsUnique and IsAscending keep the defaults of a new Index.
            With pIdxEdit
                .Fields = pFlds
            End With

            pFeatureClass.AddIndex(pIdx)

            Return True
        Catch ex As Exception
            Call ETLogs.ETO_WriteLogEntry(Err.Description & ETCommon.ETO_GetVerString(), "ET_AddSpatialIndex", False)
            Return False
        End Try

    End Function

    ''' <summary>
    ''' The result depends only on the workspace type: file-system gives "Shapefile", local database
    ''' gives "PGDB", remote database gives "SDE", and any other type gives "Undefined". If the cast
    ''' or the Workspace access throws, for example because pFeatureClass is Nothing, the function
    ''' returns Nothing.
    ''' </summary>
    Friend Function ET_GetFCDatasourceType(ByRef pFeatureClass As ESRI.ArcGIS.Geodatabase.IFeatureClass) As String

        Try
            Dim pDataset As ESRI.ArcGIS.Geodatabase.IDataset
            pDataset = pFeatureClass

            If pDataset.Workspace.Type = ESRI.ArcGIS.Geodatabase.esriWorkspaceType.esriFileSystemWorkspace Then Return "Shapefile"
            If pDataset.Workspace.Type = ESRI.ArcGIS.Geodatabase.esriWorkspaceType.esriLocalDatabaseWorkspace Then Return "PGDB"
            If pDataset.Workspace.Type = ESRI.ArcGIS.Geodatabase.esriWorkspaceType.esriRemoteDatabaseWorkspace Then Return "SDE"

            Return "Undefined"

        Catch
            Return Nothing
        End Try

    End Function

    ''' <summary>
    ''' SmallInteger maps to "Integer" and Integer maps to "Long", the same type names that
    ''' ET_CheckFieldDefs accepts in its definitions. OID, geometry and other types give "XXXX".
    ''' There is no Try, so a Nothing field raises to the caller.
    ''' </summary>
    Friend Function ET_FieldTypeString(ByVal pField As ESRI.ArcGIS.Geodatabase.IField) As String

        Select Case pField.Type
            Case ESRI.ArcGIS.Geodatabase.esriFieldType.esriFieldTypeSmallInteger
                Return "Integer"
            Case ESRI.ArcGIS.Geodatabase.esriFieldType.esriFieldTypeInteger
                Return "Long"
            Case ESRI.ArcGIS.Geodatabase.esriFieldType.esriFieldTypeSingle
                Return "Single"
            Case ESRI.ArcGIS.Geodatabase.esriFieldType.esriFieldTypeDouble
                Return "Double"
            Case ESRI.ArcGIS.Geodatabase.esriFieldType.esriFieldTypeString
                Return "String"
            Case ESRI.ArcGIS.Geodatabase.esriFieldType.esriFieldTypeDate
                Return "Date"
            Case ESRI.ArcGIS.Geodatabase.esriFieldType.esriFieldTypeBlob
                Return "Blob"
            Case Else
                Return "XXXX"
        End Select

    End Function

    ''' <summary>
    ''' fDic maps each field name to "type,length,scale", for example "Double,12,3" or "String,50,".
    ''' The fields are checked against the workspace named by sOutFName. The result follows
    ''' ET_CheckFields, where True means a problem and sError holds its text.
    ''' </summary>
    Friend Function ET_CheckFieldDefs(ByVal sOutFName As String,
                                      ByVal strShf As String,
                                      ByVal strGType As String,
                                      ByVal fDic As Dictionary(Of String, String),
                                      ByRef sError As String) As Boolean
        Dim lC As Long
        Try

            Dim iI As Integer

            ' The detail type decides only the name of the OID field further down.
            Dim sDsTypeDet As String = ET_DatasourceTypeDetail(sOutFName)

            Dim pWorkspace As ESRI.ArcGIS.Geodatabase.IFeatureWorkspace
            pWorkspace = ET_GetWorkspaceFromString(sOutFName)

            ' If no workspace can be opened, the function returns True with sError unchanged, the
            ' same value it uses for a failed check.
            If pWorkspace Is Nothing Then Return True

            Dim pFields As ESRI.ArcGIS.Geodatabase.IFields
            pFields = New ESRI.ArcGIS.Geodatabase.Fields

            Dim pFieldEdit As ESRI.ArcGIS.Geodatabase.IFieldsEdit
            pFieldEdit = pFields

            Dim pFld As ESRI.ArcGIS.Geodatabase.IField

            Dim pGDef As ESRI.ArcGIS.Geodatabase.IGeometryDef
            pGDef = New ESRI.ArcGIS.Geodatabase.GeometryDef

            Dim pGDefEdit As ESRI.ArcGIS.Geodatabase.IGeometryDefEdit
            pGDefEdit = pGDef

            With pGDefEdit
                ' A strGType other than the three shown leaves GeometryType at its default. The
                ' spatial reference is set to unknown because only the field definitions are
                ' checked.
                If strGType = "Polygon" Then .GeometryType = ESRI.ArcGIS.Geometry.esriGeometryType.esriGeometryPolygon
                If strGType = "Polyline" Then .GeometryType = ESRI.ArcGIS.Geometry.esriGeometryType.esriGeometryPolyline
                If strGType = "Point" Then .GeometryType = ESRI.ArcGIS.Geometry.esriGeometryType.esriGeometryPoint
                .SpatialReference = New ESRI.ArcGIS.Geometry.UnknownCoordinateSystem
            End With

            lC = 1
            ' Slot 0 holds the OID, slot 1 holds the geometry, and the dictionary fields fill
            ' slots 2 onward. With three entries, FieldCount is 5 and iI ends at 5.
            pFieldEdit.FieldCount = 2 + fDic.Count
            pFld = New ESRI.ArcGIS.Geodatabase.Field
            With CType(pFld, ESRI.ArcGIS.Geodatabase.IFieldEdit)
                ' A shapefile target gets an OID column named "OID". Every other detail type gets
                ' "OBJECTID".
                If sDsTypeDet = "Shapefile" Then
                    .Name = "OID"
                Else
                    .Name = "OBJECTID"
                End If
                .Type = ESRI.ArcGIS.Geodatabase.esriFieldType.esriFieldTypeOID
            End With
            pFieldEdit.Field(0) = pFld
            pFld = New ESRI.ArcGIS.Geodatabase.Field
            With CType(pFld, ESRI.ArcGIS.Geodatabase.IFieldEdit)
                .Name = strShf
                .Type = ESRI.ArcGIS.Geodatabase.esriFieldType.esriFieldTypeGeometry
                .GeometryDef = pGDef
            End With
            pFieldEdit.Field(1) = pFld

            iI = 2

            lC = 2
            For Each sKEY As String In fDic.Keys
                lC = 3
                Dim sInput As String = sKEY
                lC = 31
                Dim sVal As String = fDic.Item(sKEY)
                lC = 32
                ' Split always returns at least one element, so SubStrings(0) exists. A missing
                ' second or third part makes the next index throw, which the Catch reports with lC
                ' 34 or 35.
                Dim SubStrings() As String = Split(sVal, ",")
                lC = 33
                Dim sType As String = SubStrings(0)
                lC = 34
                Dim iLength As Integer
                ' An empty length defaults to 4. Otherwise the string is converted implicitly, so
                ' a non-numeric value throws with lC still 34. "String,,": length 4, scale 0.
                If Len(SubStrings(1)) = 0 Then iLength = 4 Else iLength = SubStrings(1)
                lC = 35
                Dim iScale As Integer
                If Len(SubStrings(2)) = 0 Then iScale = 0 Else iScale = SubStrings(2)

                lC = 4
                pFld = New ESRI.ArcGIS.Geodatabase.Field
                lC = 5
                With CType(pFld, ESRI.ArcGIS.Geodatabase.IFieldEdit)
                    lC = 51
                    .Editable = True
                    .Name = sInput
                    lC = 52
                    ' For String the number sets Length. For the numeric types it sets Precision,
                    ' and Double also gets Scale ("Double,12,3" gives precision 12, scale 3). Any
                    ' other type name leaves the field with a default type and only its name set.
                    Select Case sType
                        Case "String"
                            .Length = iLength
                            .Type = ESRI.ArcGIS.Geodatabase.esriFieldType.esriFieldTypeString
                        Case "Double"
                            .Precision = iLength
                            .Type = ESRI.ArcGIS.Geodatabase.esriFieldType.esriFieldTypeDouble
                            .Scale = iScale
                        Case "Long"
                            .Precision = iLength
                            .Type = ESRI.ArcGIS.Geodatabase.esriFieldType.esriFieldTypeInteger
                        Case "Integer"
                            .Precision = iLength
                            .Type = ESRI.ArcGIS.Geodatabase.esriFieldType.esriFieldTypeSmallInteger
                    End Select
                End With
                lC = 6
                pFieldEdit.Field(iI) = pFld

                iI = iI + 1
            Next

            lC = 7
            ET_CheckFieldDefs = ET_CheckFields(pWorkspace, pFields, sError)

        Catch
            ' lC names the last step reached. For example, 33, 34 or 35 means the value string had
            ' fewer than three comma-separated parts. The function then returns True, an error, as
            ' ET_CheckFields does.
            sError = "Undefined error " & lC
            Return True
        End Try
    End Function

    ''' <summary>
    ''' Input and validate workspaces are the same, so the fields are checked against that
    ''' workspace's own naming rules. Validate fills an error enumerator and a corrected copy of the
    ''' fields.
    ''' </summary>
    Friend Function ET_CheckFields(ByVal pWorkspace As ESRI.ArcGIS.Geodatabase.IWorkspace,
                                   ByVal pFields As ESRI.ArcGIS.Geodatabase.IFields,
                                   ByRef sError As String) As Boolean
        Try
            Dim pEnumFieldError As ESRI.ArcGIS.Geodatabase.IEnumFieldError = Nothing
            Dim pValidFields As ESRI.ArcGIS.Geodatabase.IFields = Nothing
            'Use a Field Checker object to validate all fields for their respective workspace
            Dim pFieldChecker As ESRI.ArcGIS.Geodatabase.IFieldChecker
            pFieldChecker = New ESRI.ArcGIS.Geodatabase.FieldChecker
            pFieldChecker.InputWorkspace = pWorkspace
            pFieldChecker.ValidateWorkspace = pWorkspace
            pFieldChecker.Validate(pFields, pEnumFieldError, pValidFields)

            'Get first error from the field error enumerator and report the issue back to the user
            ET_CheckFields = False
            ' A Nothing enumerator is taken to mean there are no errors. Only the first error is
            ' described, and the name comes from pValidFields at the same index, so it may already
            ' be the corrected name. If the enumerator is present but empty, Next returns Nothing,
            ' the access throws, and the Catch returns True with "Undefined error".
            If pEnumFieldError IsNot Nothing Then
                pEnumFieldError.Reset()
                Dim pFieldError As ESRI.ArcGIS.Geodatabase.IFieldError
                pFieldError = pEnumFieldError.Next
                sError = "Field: " & pValidFields.Field(pFieldError.FieldIndex).Name & " ==> " & ReturnFieldErrorText(pFieldError.FieldError)
                Return True
            Else
                sError = ""
                Return ET_CheckFields
            End If
        Catch
            sError = "Undefined error"
            Return True
        End Try
    End Function

    Friend Function ReturnFieldErrorText(ByVal eFieldNameErrorType As ESRI.ArcGIS.Geodatabase.esriFieldNameErrorType) As String
        'Returns a string for the name error type
        Select Case eFieldNameErrorType
            Case ESRI.ArcGIS.Geodatabase.esriFieldNameErrorType.esriDuplicatedFieldName
                Return "Duplicated Field Name"
            Case ESRI.ArcGIS.Geodatabase.esriFieldNameErrorType.esriInvalidCharacter
                Return "Invalid Character"
            Case ESRI.ArcGIS.Geodatabase.esriFieldNameErrorType.esriInvalidFieldNameLength
                Return "Invalid Field Name Length"
            Case ESRI.ArcGIS.Geodatabase.esriFieldNameErrorType.esriNoFieldError
                Return "No Field Error"
            Case ESRI.ArcGIS.Geodatabase.esriFieldNameErrorType.esriSQLReservedWord
                Return "SQL Reserved Word"
            Case Else
                Return "Unknown Error Type"
        End Select
    End Function

    ''' <summary>
    ''' The target is classified and split into path and name by two helpers. The workspace is then
    ''' opened from sPath with a window handle of 0.
    ''' </summary>
    Friend Function ET_GetWorkspaceFromString(ByVal sOutFName As String) As ESRI.ArcGIS.Geodatabase.IFeatureWorkspace
        Try

            Dim pFWS As ESRI.ArcGIS.Geodatabase.IFeatureWorkspace
            Dim sPath As String = ""
            Dim sName As String = ""

            Dim sDsTypeDet As String = ET_DatasourceTypeDetail(sOutFName)
            Dim sOutputPath As String = ET_PathAndNameFromString(sOutFName, sPath, sName)
            Dim pWSF As ESRI.ArcGIS.Geodatabase.IWorkspaceFactory
            Dim pType As System.Type
            Dim [lib] As Object

            ' Each factory is created late-bound from its ProgID, either through CreateObject or
            ' through GetTypeFromProgID and Activator. Both create COM objects and need the
            ' matching ArcGIS libraries registered. Any detail type other than these three returns
            ' Nothing.
            If sDsTypeDet = "Shapefile" Then
                'Shapefiles
                [lib] = CreateObject("esriDataSourcesFile.ShapefileWorkspaceFactory")
                pWSF = [lib]
                pFWS = pWSF.OpenFromFile(sPath, 0)
            ElseIf sDsTypeDet = "PGDB" Then
                'PGDB
                pType = Type.GetTypeFromProgID("esriDataSourcesGDB.AccessWorkspaceFactory")
                [lib] = Activator.CreateInstance(pType)
                pWSF = [lib]
                pFWS = pWSF.OpenFromFile(sPath, 0)
            ElseIf sDsTypeDet = "FGDB" Then
                'FGDB
                pType = Type.GetTypeFromProgID("esriDataSourcesGDB.FileGDBWorkspaceFactory")
                [lib] = Activator.CreateInstance(pType)
                pWSF = [lib]
                pFWS = pWSF.OpenFromFile(sPath, 0)
            Else
                Return Nothing
            End If

            Return pFWS

        Catch
            ' A missing ProgID or a failed OpenFromFile ends up here, so callers only see Nothing,
            ' and the reason is in the log.
            Call ETLogs.ETO_WriteLogEntry(Err.Description & ETCommon.ETO_GetVerString(), "ET_GetWorkspaceFromString", False)
            Return Nothing
        End Try
    End Function

    ''' <summary>
    ''' Every row is visited in cursor order, and its sInField value is used as a dictionary key.
    ''' With bID False, the first occurrence gets 0 and later ones get 1, 2, ...: values A, B, A, A
    ''' give 0, 0, 1, 2. With bID True, the first occurrence gets -1 and later ones get the OID of
    ''' the first: A (OID 5), B (OID 7), A (OID 9) give -1, -1, 5.
    ''' </summary>
    Friend Function ET_MarkDuplicates2(ByVal pInFC As ESRI.ArcGIS.Geodatabase.IFeatureClass,
                                       ByVal sInField As String,
                                       Optional bID As Boolean = False,
                                       Optional sDupField As String = "ET_DUP") As Boolean
        Dim pDIC As Dictionary(Of String, Integer)
        Dim iI As Integer
        Dim iIn As Integer
        Dim iDup As Integer
        Dim lC As Long = 0

        Dim pFCur As ESRI.ArcGIS.Geodatabase.IFeatureCursor = Nothing
        Dim pFE As ESRI.ArcGIS.Geodatabase.IFeature

        Try

            Dim sKey As String

            pDIC = New Dictionary(Of String, Integer)

            Dim sTitle As String = " ET GeoWizards ==> Mark Duplicates"
            Dim sMessage As String = "Analyzing field values"

            iIn = pInFC.FindField(sInField)
            If iIn = -1 Then
                Call ETLogs.ETO_WriteLogEntry("Field not found", "ET_MarkDuplicates2", False)
                Return False
            End If

            iDup = pInFC.FindField(sDupField)
            If iDup = -1 Then
                ' A missing duplicates field is created. Its index is then looked up again below
                ' because the earlier lookup returned -1.
                Call UsedInGP.ET_AddField(pInFC, sDupField, "lng", 16, 0, "t", 0)
            Else
                ' The test compares enum values, so SmallInteger, Integer, Single, Double and
                ' String fields pass, while Date, OID, geometry and later types are refused.
                If pInFC.Fields.Field(iDup).Type > ESRI.ArcGIS.Geodatabase.esriFieldType.esriFieldTypeString Then
                    Call ETLogs.ETO_WriteLogEntry("Numeric duplicates field is required", "ET_MarkDuplicates2", False)
                    Return False
                End If
            End If

            iDup = pInFC.FindField(sDupField)
            If iDup = -1 Then Return False

            iI = pInFC.FeatureCount(Nothing)

            lC = 11
            ' A non-recycling update cursor with no filter covers all rows. Each row is changed
            ' and written back with UpdateFeature inside the loop.
            pFCur = pInFC.Update(Nothing, False)

            pFE = pFCur.NextFeature

            'populate dictionary with current max values
            Dim lDupID As Integer = 0
            Dim lCurID As Integer = 0

            lC = 12
            While (pFE IsNot Nothing)
                lC = 13
                ' Null values become the key "", so they are grouped with empty strings as one
                ' value.
                If IsDBNull(pFE.Value(iIn)) Then
                    sKey = ""
                Else
                    sKey = pFE.Value(iIn).ToString
                End If
                If bID Then
                    If pDIC.ContainsKey(sKey) Then
                        lDupID = pDIC.Item(sKey)
                        pFE.Value(iDup) = lDupID
                    Else
                        pFE.Value(iDup) = -1
                        '-1 requires inspection because this has a duplicate, but is not a duplicate
                        pDIC.Add(sKey, pFE.OID)
                    End If
                Else
                    If pDIC.ContainsKey(sKey) Then
                        lDupID = pDIC.Item(sKey) + 1
                        pDIC.Item(sKey) = lDupID
                        pFE.Value(iDup) = lDupID
                    Else
                        pFE.Value(iDup) = 0
                        pDIC.Add(sKey, 0)
                    End If
                End If

                pFCur.UpdateFeature(pFE)

                pFE = pFCur.NextFeature
                lCurID = lCurID + 1
            End While

            lC = 2
            Return True

        Catch
            ' lC tells the log where the failure happened: 11 means cursor creation, and 12 or 13
            ' means the row loop.
            Call ETLogs.ETO_WriteLogEntry(Err.Description & ETCommon.ETO_GetVerString(), "ET_MarkDuplicates2 w=" & lC, False)
            Return False
        Finally
            ' This runs on every exit path, including the early returns where pFCur is still
            ' Nothing.
            ETCommon.ET_ReleaseObject(pFCur)
        End Try
    End Function
End Module
