' Helpers that prepare ArcGIS geodatabase objects for geoprocessing: they build a dataset's path
' from a feature class, add fields, pick polygon label points, classify and split full paths,
' rename fields for dBASE or geodatabase output, check a geodatabase for name clashes, and join
' strings with semicolons. ET_DoesPGDBFeatureClassExist first calls ET_DatasourceTypeDetail to
' pick a workspace factory and ET_PathAndNameFromString to split the path at its last backslash.
' ET_GetLabelPoint tries ET_GetStandardLabel before falling back to the centroid. Every member
' catches its own exceptions and returns a fallback value instead of raising.
Imports ESRI.ArcGIS.Geodatabase
Imports ESRI.ArcGIS.Geometry
Imports ESRI.ArcGIS.esriSystem
Imports ESRI.ArcGIS.Geoprocessing
Imports System.Runtime.InteropServices
Imports ESRI.ArcGIS.DataSourcesFile

Module UsedInGP
    ''' <summary>
    ''' A directory workspace holds shapefiles, so ".shp" is appended there; for example, workspace
    ''' C:\data with browse name roads gives C:\data\roads.shp. Any other workspace gives path\name
    ''' with no extension. Any failure returns an empty string.
    ''' </summary>
    Friend Function ET_GetDatasetPath(ByVal pFeatureClass As IFeatureClass) As String
        Try
            Dim pDataset As IDataset
            pDataset = DirectCast(pFeatureClass, IDataset)
            Dim pWorkspace As IWorkspace
            pWorkspace = pDataset.Workspace
            If pWorkspace.IsDirectory Then
                Return pWorkspace.PathName & "\" & pDataset.BrowseName & ".shp"
            Else
                Return pWorkspace.PathName & "\" & pDataset.BrowseName
            End If
        Catch
            Return ""
        End Try
    End Function
    ''' <summary>
    ''' fType accepts a short or a long spelling, such as "dbl" or "Double". An unrecognised type
    ''' leaves Type unset, but AddField is still tried, and any error is swallowed. Precision takes
    ''' fWidth for every type, and Scale is set only for doubles.
    ''' </summary>
    Friend Sub ET_AddField(ByVal pFeatureClass As IFeatureClass, ByVal fName As String, ByVal fType As String, ByVal fWidth As Integer, ByVal fDec As Integer, ByVal dstr As String, ByVal dnum As Integer)
        Try
            Dim pField As IField = New Field
            Dim pFieldEdit As IFieldEdit
            pFieldEdit = DirectCast(pField, IFieldEdit)
            ' FindField returns -1 only when the name is absent, so calling this again for an
            ' existing field changes nothing.
            If pFeatureClass.FindField(fName) <> -1 Then Exit Sub
            With pFieldEdit
                .Editable = True
                .Precision = fWidth
                .Name = fName
                If fType = "str" Or fType = "String" Then
                    .Type = esriFieldType.esriFieldTypeString
                    .DefaultValue = dstr
                ElseIf fType = "dbl" Or fType = "Double" Then
                    .Type = esriFieldType.esriFieldTypeDouble
                    .Scale = fDec
                    .DefaultValue = dnum
                ElseIf fType = "lng" Or fType = "Long" Then
                    .Type = esriFieldType.esriFieldTypeInteger
                    .DefaultValue = dnum
                ElseIf fType = "small" Or fType = "Integer" Then
                    .Type = esriFieldType.esriFieldTypeSmallInteger
                    .DefaultValue = dnum
                End If
            End With
            pFeatureClass.AddField(pField)
        Catch
        End Try
    End Sub
    ''' <summary>
    ''' An empty polygon gives Nothing. Otherwise the label point is used, and the centroid is the
    ''' fallback only when ET_GetStandardLabel returned Nothing because reading LabelPoint raised an
    ''' error.
    ''' </summary>
    Friend Function ET_GetLabelPoint(ByRef pPolygon As IPolygon4) As IPoint
        Dim pPoint As IPoint = Nothing
        Try
            If pPolygon.IsEmpty Then
                Return Nothing
            End If
            pPoint = ET_GetStandardLabel(pPolygon)
            If Not pPoint Is Nothing Then
                Return pPoint
            End If
            Dim pArea As IArea = DirectCast(pPolygon, IArea)
            Dim pCentroid As IPoint = pArea.Centroid
            Return pCentroid
        Catch ex As Exception
            Return Nothing
        End Try
    End Function
    Friend Function ET_GetStandardLabel(ByRef pPolygon As IPolygon4) As IPoint
        Try
            Dim pArea As IArea = DirectCast(pPolygon, IArea)
            Return pArea.LabelPoint
        Catch
            Return Nothing
        End Try
    End Function
    ''' <summary>
    ''' Splits the path at its last backslash and decides the type from the extension of the name or
    ''' of the parent path. For example, C:\w\d.gdb\roads gives "FGDB", C:\w\roads.shp gives
    ''' "Shapefile", and a .mdb parent gives "Unknown".
    ''' </summary>
    Friend Function ET_DatasourceTypeDetail(ByRef sFullName As String) As String
        Dim sPath As String = String.Empty
        Dim sNam As String = String.Empty
        Dim nLen, i As Integer
        Dim pSep As String
        Try
            nLen = Len(sFullName)
            pSep = "\"
            ' The scan runs backwards from the last character. If no backslash is found, i reaches
            ' 0 and Mid raises an error for a start of 0, so the Catch returns "Unknown". An empty
            ' string takes the same path.
            For i = nLen To 0 Step -1
                If Mid(sFullName, i, 1) = pSep Then
                    sPath = Mid(sFullName, 1, i - 1)
                    sNam = Right(sFullName, nLen - i)
                    Exit For
                End If
            Next
            'now check name
            If UCase(Right(sNam, 4)) = ".SHP" Or UCase(Right(sNam, 4)) = ".DBF" Then
                Return "Shapefile"
            ElseIf UCase(Right(sPath, 4)) = ".MDB" Then
                Return "Unknown"
            ElseIf UCase(Right(sPath, 4)) = ".GDB" Then
                Return "FGDB"
            Else
                Return "Unknown"
            End If
        Catch
            Return "Unknown"
        End Try
    End Function

    ''' <summary>
    ''' The optional fieldDic receives short name → original name for every field. Add raises an
    ''' error on a key that is already present, and that error makes the whole function return
    ''' Nothing.
    ''' </summary>
    Friend Function ET_ConvertToDbfFields2(ByRef pFields As IFields, Optional ByRef fieldDic As Dictionary(Of String, String) = Nothing) As IFields
        Dim nameDic As New Dictionary(Of String, String)
        Dim shortName As String
        Dim fieldName As String
        Dim i As Integer
        Dim m As Integer

        Try
            Dim pNewFields As IFields = New Fields

            Dim pNewFieldsEdit As IFieldsEdit
            pNewFieldsEdit = DirectCast(pNewFields, IFieldsEdit)
            ' The count is set first so that each slot can be filled by index below.
            pNewFieldsEdit.FieldCount = pFields.FieldCount

            Dim pField As IField
            Dim pFieldClone As IClone
            Dim pNewField As IField
            Dim pFieldEdit As IFieldEdit

            For i = 0 To pFields.FieldCount - 1
                pField = pFields.Field(i)
                fieldName = pField.Name
                ' dBASE field names hold at most ten characters, so longer names are cut to ten,
                ' and every name is checked against the names already given out.
                If Len(fieldName) > 10 Then
                    shortName = Left(fieldName, 10)
                Else
                    shortName = fieldName
                End If
                If InStr(shortName, ".") <> 0 Then shortName = Replace(shortName, ".", "_")
                ' A clash is renamed to the first eight characters plus a counter. For example,
                ' POPULATION_2000 takes POPULATION, and then POPULATION_2010 becomes POPULATI1.
                ' From m = 10 on, the name is still ten characters long.
                If nameDic.ContainsKey(shortName) Then
                    m = 1
                    Do While nameDic.ContainsKey(shortName)
                        shortName = Left(fieldName, 8) & m
                        If InStr(shortName, ".") <> 0 Then shortName = Replace(shortName, ".", "_")
                        m += 1
                        ' After 98 tries the loop gives up, even if the name still clashes. The
                        ' name is then not added to nameDic a second time.
                        If m > 98 Then Exit Do
                    Loop
                End If
                If Not nameDic.ContainsKey(shortName) Then nameDic.Add(shortName, "1")

                ' Each field is cloned so that the source fields are left untouched and only the
                ' name changes on the copy.
                pFieldClone = pField
                pNewField = pFieldClone.Clone
                pFieldEdit = pNewField
                pFieldEdit.Name = shortName
                pNewFieldsEdit.Field(i) = pNewField

                If fieldDic IsNot Nothing Then fieldDic.Add(shortName, fieldName)
            Next i

            Dim pUID As New UID
            pUID.Generate()

            Return pNewFields

        Catch
            Return Nothing
        End Try
    End Function

    ''' <summary>
    ''' Returns True when the name is already a feature class (bCanReplace True) or another kind of
    ''' dataset (bCanReplace False), and returns False only when the name is free. Any error returns
    ''' True and leaves bCanReplace as it was.
    ''' </summary>
    Friend Function ET_DoesPGDBFeatureClassExist(ByVal sFullName As String, Optional ByRef bCanReplace As Boolean = True) As Boolean
        'This is for PERSONGEODATABASE and FILE GEODATABASE only
        Dim sRet As String
        Dim sPath As String = String.Empty
        Dim sNam As String = String.Empty
        Dim sTmp As String = String.Empty
        Dim bExists As Boolean
        Dim nStep As Integer
        Dim pWSF As IWorkspaceFactory = Nothing
        Try
            nStep = 1
            'create the workspace factory
            Dim sTyp As String = ET_DatasourceTypeDetail(sFullName)
            nStep = 11
            'geodatabase feature class:
            sRet = ET_PathAndNameFromString(sFullName, sPath, sNam)
            nStep = 12
            ' ET_DatasourceTypeDetail returns only "Shapefile", "FGDB" or "Unknown". If neither
            ' branch sets pWSF, the OpenFromFile call below raises an error and the Catch reports
            ' the name as existing.
            If sTyp = "PGDB" Then
                Dim pTY As Type = Type.GetTypeFromProgID("esriDataSourcesGDB.AccessWorkspaceFactory")
                Dim pObj As Object = Activator.CreateInstance(pTY)
                pWSF = DirectCast(pObj, IWorkspaceFactory)
            ElseIf sTyp = "FGDB" Then
                Dim pTY As Type = Type.GetTypeFromProgID("esriDataSourcesGDB.FileGDBWorkspaceFactory")
                Dim pObj As Object = Activator.CreateInstance(pTY)
                pWSF = DirectCast(pObj, IWorkspaceFactory)
            Else
            End If
            nStep = 13
            ' sPath is the workspace, such as the .gdb folder, and sNam is the dataset name looked
            ' up in it.
            Dim pWS2 As IWorkspace2 = DirectCast(pWSF.OpenFromFile(sPath, 0), IWorkspace2)
            nStep = 4
            'Now check to see if there will be confusion from same named tables or feature classes
            bExists = pWS2.NameExists(esriDatasetType.esriDTFeatureClass, sNam)
            ' A feature class with this name can be overwritten, so bCanReplace stays True.
            If bExists = True Then
                bCanReplace = True
                Return True
            End If
            'Does it exist as something OTHER than a geodatabase feature class?
            bCanReplace = True
            bExists = pWS2.NameExists(esriDatasetType.esriDTTable, sNam)
            If bExists = True Then bCanReplace = False
            bExists = pWS2.NameExists(esriDatasetType.esriDTRasterDataset, sNam)
            If bExists = True Then bCanReplace = False
            bExists = pWS2.NameExists(esriDatasetType.esriDTToolbox, sNam)
            If bExists = True Then bCanReplace = False
            bExists = pWS2.NameExists(esriDatasetType.esriDTFeatureDataset, sNam)
            If bExists = True Then bCanReplace = False
            bExists = pWS2.NameExists(esriDatasetType.esriDTGeometricNetwork, sNam)
            If bExists = True Then bCanReplace = False
            bExists = pWS2.NameExists(esriDatasetType.esriDTNetworkDataset, sNam)
            If bExists = True Then bCanReplace = False
            bExists = pWS2.NameExists(esriDatasetType.esriDTRasterCatalog, sNam)
            If bExists = True Then bCanReplace = False
            bExists = pWS2.NameExists(esriDatasetType.esriDTTerrain, sNam)
            If bExists = True Then bCanReplace = False
            bExists = pWS2.NameExists(esriDatasetType.esriDTTopology, sNam)
            If bExists = True Then bCanReplace = False
            If bCanReplace = True Then Return False
            Return True
        Catch
            Return True
        End Try
    End Function
    ''' <summary>
    ''' Fills sPath and sNam from the text around the last backslash and returns them joined as
    ''' "path|name". For example, C:\a\b gives "C:\a|b". With no backslash, Mid raises an error at
    ''' index 0, so the function returns an empty string and leaves sPath and sNam unchanged.
    ''' </summary>
    Friend Function ET_PathAndNameFromString(ByVal sFullName As String, ByRef sPath As String, ByRef sNam As String) As String
        Try
            Dim i, nLen As Integer
            Dim pSep As String
            Dim nStep As Long
            nLen = Len(sFullName)
            pSep = "\"
            nStep = 1
            For i = nLen To 0 Step -1
                If Mid(sFullName, i, 1) = pSep Then
                    nStep = 2
                    sPath = Mid(sFullName, 1, i - 1)
                    nStep = 3
                    sNam = Right(sFullName, nLen - i)
                    nStep = 4
                    Exit For
                End If
            Next
            Return sPath & "|" & sNam
        Catch
            Return String.Empty
        End Try
    End Function

    ''' <summary>
    ''' Copies every field, replacing dots with underscores. It does not shorten names, because
    ''' geodatabase names have no ten-character limit in this code.
    ''' </summary>
    Friend Function ET_ConvertToPGDBFields2(ByRef pFields As IFields) As IFields
        Dim shortName As String
        Dim fieldName As String
        Dim i As Integer

        Dim pFieldClone As IClone
        Dim pField As IField
        Dim pFieldEdit As IFieldEdit
        Dim pNewFieldsEdit As IFieldsEdit
        Dim pNewField As IField
        Dim pNewFields As IFields

        Try
            pNewFields = New Fields

            pNewFieldsEdit = DirectCast(pNewFields, IFieldsEdit)
            pNewFieldsEdit.FieldCount = pFields.FieldCount

            For i = 0 To pFields.FieldCount - 1
                pField = pFields.Field(i)
                fieldName = pField.Name
                shortName = fieldName
                If InStr(shortName, ".") <> 0 Then shortName = Replace(shortName, ".", "_")

                pFieldClone = pField
                pNewField = pFieldClone.Clone
                pFieldEdit = pNewField
                pFieldEdit.Name = shortName
                pNewFieldsEdit.Field(i) = pNewField
            Next i

            Dim pUID As New UID
            pUID.Generate()

            Return pNewFields

        Catch
            Return Nothing
        Finally
            ' The Finally block runs after the return value has been taken, so setting pNewFields
            ' to Nothing here does not change what the caller receives.
            pNewFields = Nothing
            pNewField = Nothing
            pField = Nothing
            pFieldEdit = Nothing
            pNewFieldsEdit = Nothing
            pFieldClone = Nothing
        End Try
    End Function

    '=============================================================
    Friend Function stringListFromDic(stringDic As Dictionary(Of String, String)) As String
        ' Builds "key value" pairs joined by semicolons in the dictionary's enumeration order. For
        ' example, {A:1, B:2} gives "A 1;B 2". An empty dictionary gives an empty string, and a
        ' Nothing dictionary raises an error that is caught, returning an empty string.
        Dim listString As String = String.Empty
        Dim keyString As String
        Dim i As Integer

        Try
            i = 0
            For Each iName As String In stringDic.Keys
                keyString = iName & " " & stringDic(iName)
                ' The counter makes the first item go in without a leading separator.
                If i = 0 Then
                    listString = listString + keyString
                Else
                    listString = listString + ";" & keyString
                End If
                i += 1
            Next

            Return listString
        Catch ex As Exception
            Return listString
        End Try
    End Function

    ''' <summary>
    ''' Joins the items with semicolons, so {"a","b","c"} gives "a;b;c". An empty list gives an
    ''' empty string, and so does a Nothing list, whose error is caught.
    ''' </summary>
    Friend Function stringListFromList(stringList As List(Of String)) As String
        Dim listString As String = String.Empty
        Dim theString As String
        Dim i As Integer

        Try
            i = 0
            For Each theString In stringList
                If i = 0 Then
                    listString = listString + theString
                Else
                    listString = listString + ";" & theString
                End If
                i += 1
            Next

            Return listString
        Catch ex As Exception
            Return listString
        End Try
    End Function
End Module
