' Writes values into attribute fields of every feature in an ArcObjects feature class, using an
' update cursor that walks all rows and writes each one back. Geometry measures are X/Y/Z/M, the
' middle, start or end point, centroid, label point, length or area. Attribute values are joined
' field text, a constant, a replaced value or the object ID. ET_Calculate is the entry point for
' the geometry measures: it checks the task against the shape type and hands off to a per-shape
' function. That function creates any missing ET_ output fields through ET_AddField and then calls
' ET_CalcGeomField, which looks those fields up by fixed name. ET_CalcGeomFieldSimple does the
' same calculation into fields the caller names instead. Every function returns False and writes
' an ETLogs entry on failure, and releases its cursor in a Finally block.
Imports System.Runtime.InteropServices
Imports ESRI.ArcGIS.CatalogUI
Imports ESRI.ArcGIS.Geodatabase
Imports ESRI.ArcGIS.Geometry
Imports ESRI.ArcGIS.esriSystem
Imports ESRI.ArcGIS.DataSourcesFile

''' <summary>
''' Holds Friend functions for use within this assembly. All of them follow one pattern: resolve
''' field indexes, open an update cursor with no filter, change each feature, call UpdateFeature,
''' and log any exception together with a progress marker.
''' </summary>
Module CYVOVO_ET_Calculate
    'Calculate geometry values into the given fields
    Friend Function ET_CalcGeomFieldSimple(ByVal pInFC As IFeatureClass, ByVal sDo As String, ByVal sField As String, Optional ByVal sField2 As String = "") As Boolean
        ' Computes one geometry measure per feature into fields the caller chooses. sField takes X
        ' (or the single value) and sField2 takes Y, so the two-value tasks XY, XYMiddle, XYStart,
        ' XYEnd, XYCenter and XYLabel need both names.
        Dim pFCursor As IFeatureCursor = Nothing
        Dim pCount As Integer
        Dim i As Integer
        Dim lFieldNum As Integer
        Dim lFieldNum2 As Integer
        Dim pInFeature As IFeature
        Dim pInGeo As IGeometry
        Dim pArea As IArea
        Dim pCurve As ICurve
        Dim pPoint As IPoint
        Dim pPolygon As IPolygon
        Dim sMessage As String
        Dim sPath As String
        Dim sMsgTitle As String
        ' Progress marker written into the log path on failure. 11 means before the cursor opened,
        ' 12 means the cursor is open and the first row has been fetched, 13 means inside the
        ' loop, and 2 means the loop finished.
        Dim w As Long

        ' Starts as False so that every early Exit Function reports failure without setting the
        ' result again.
        ET_CalcGeomFieldSimple = False

        Try
            sMessage = "ET GeoWizards ==> ET_Calculate Geometry"
            sMsgTitle = "Calculating....."

            'Set field index
            lFieldNum = pInFC.FindField(sField)
            ' The primary field is required for every task, so a missing field stops the run
            ' before any row is touched.
            If lFieldNum = -1 Then
                sMessage = "Required field not found!"
                sPath = "ET_CalcGeomField"
                ETLogs.ETO_WriteLogEntry(sMessage, sPath, False)
                ET_CalcGeomFieldSimple = False
                Exit Function
            End If
            ' The second field is only looked up when a name was passed; an empty sField2 skips
            ' this lookup.
            If sField2 <> "" Then
                lFieldNum2 = pInFC.FindField(sField2)
                If lFieldNum2 = -1 Then
                    sMsgTitle = "Required field not found!"
                    sMessage = "ET_CalcGeomField"
                    ETLogs.ETO_WriteLogEntry(sMsgTitle, sMessage, False)
                    ET_CalcGeomFieldSimple = False
                    Exit Function
                End If
            End If

            ' Checks per task before the cursor opens. Z and M also require the feature class to
            ' carry Z or M values, tested through ET_FCHasZ and ET_FCHasM. A task string not
            ' listed here passes without a check.
            Select Case sDo
                Case "XY"
                    If ((lFieldNum = -1) Or (lFieldNum2 = -1)) Then
                        sMsgTitle = "Required field not found!"
                        sMessage = "ET_CalcGeomFieldSimple"
                        ETLogs.ETO_WriteLogEntry(sMsgTitle, sMessage, False)
                        ET_CalcGeomFieldSimple = False
                        Exit Function
                    End If
                Case "Z"
                    ' A point class without Z is rejected here rather than reading a Z value from
                    ' each point inside the loop.
                    If ET_FCHasZ(pInFC) Then
                        If lFieldNum = -1 Then
                            sMsgTitle = "Required field not found!"
                            sMessage = "ET_CalcGeomFieldSimple"
                            ETLogs.ETO_WriteLogEntry(sMsgTitle, sMessage, False)
                            ET_CalcGeomFieldSimple = False
                            Exit Function
                        End If
                    Else
                        sMsgTitle = "The input feature class does not have Z"
                        sMessage = "ET_CalcGeomFieldSimple"
                        ETLogs.ETO_WriteLogEntry(sMsgTitle, sMessage, False)
                        ET_CalcGeomFieldSimple = False
                        Exit Function
                    End If
                Case "M"
                    If ET_FCHasM(pInFC) Then
                        If lFieldNum = -1 Then
                            sMsgTitle = "Required field not found!"
                            sMessage = "ET_CalcGeomFieldSimple"
                            ETLogs.ETO_WriteLogEntry(sMsgTitle, sMessage, False)
                            ET_CalcGeomFieldSimple = False
                            Exit Function
                        End If
                    Else
                        sMsgTitle = "The input feature class does not have M"
                        sMessage = "ET_CalcGeomFieldSimple"
                        ETLogs.ETO_WriteLogEntry(sMsgTitle, sMessage, False)
                        ET_CalcGeomFieldSimple = False
                        Exit Function
                    End If
                Case "XYMiddle"
                    If ((lFieldNum = -1) Or (lFieldNum2 = -1)) Then
                        sMsgTitle = "Required field not found!"
                        sMessage = "ET_CalcGeomFieldSimple"
                        ETLogs.ETO_WriteLogEntry(sMsgTitle, sMessage, False)
                        ET_CalcGeomFieldSimple = False
                        Exit Function
                    End If
                Case "XYStart"
                    If ((lFieldNum = -1) Or (lFieldNum2 = -1)) Then
                        sMsgTitle = "Required field not found!"
                        sMessage = "ET_CalcGeomFieldSimple"
                        ETLogs.ETO_WriteLogEntry(sMsgTitle, sMessage, False)
                        ET_CalcGeomFieldSimple = False
                        Exit Function
                    End If
                Case "XYEnd"
                    If ((lFieldNum = -1) Or (lFieldNum2 = -1)) Then
                        sMsgTitle = "Required field not found!"
                        sMessage = "ET_CalcGeomFieldSimple"
                        ETLogs.ETO_WriteLogEntry(sMsgTitle, sMessage, False)
                        ET_CalcGeomFieldSimple = False
                        Exit Function
                    End If
                Case "Length"
                    If lFieldNum = -1 Then
                        sMsgTitle = "Required field not found!"
                        sMessage = "ET_CalcGeomFieldSimple"
                        ETLogs.ETO_WriteLogEntry(sMsgTitle, sMessage, False)
                        ET_CalcGeomFieldSimple = False
                        Exit Function
                    End If
                Case "XYCenter"
                    If ((lFieldNum = -1) Or (lFieldNum2 = -1)) Then
                        sMsgTitle = "Required field not found!"
                        sMessage = "ET_CalcGeomFieldSimple"
                        ETLogs.ETO_WriteLogEntry(sMsgTitle, sMessage, False)
                        ET_CalcGeomFieldSimple = False
                        Exit Function
                    End If
                Case "XYLabel"
                    If ((lFieldNum = -1) Or (lFieldNum2 = -1)) Then
                        sMsgTitle = "Required field not found!"
                        sMessage = "ET_CalcGeomFieldSimple"
                        ETLogs.ETO_WriteLogEntry(sMsgTitle, sMessage, False)
                        ET_CalcGeomFieldSimple = False
                        Exit Function
                    End If
                Case "Area"
                    If lFieldNum = -1 Then
                        sMsgTitle = "Required field not found!"
                        sMessage = "ET_CalcGeomFieldSimple"
                        ETLogs.ETO_WriteLogEntry(sMsgTitle, sMessage, False)
                        ET_CalcGeomFieldSimple = False
                        Exit Function
                    End If
            End Select

            'Count
            pCount = pInFC.FeatureCount(Nothing)
            w = 11
            ' A Nothing filter makes the cursor visit every row. Passing False for recycling gives
            ' each NextFeature call its own feature object, so setting values on one feature does
            ' not disturb the next.
            pFCursor = pInFC.Update(Nothing, False)
            pInFeature = pFCursor.NextFeature
            i = 0
            w = 12

            'loop
            Do Until pInFeature Is Nothing
                w = 13
                pInGeo = pInFeature.Shape
                ' Features with an empty shape are skipped and not written back, so their target
                ' fields keep whatever values they already held.
                If pInGeo.IsEmpty = False Then

                    Select Case sDo
                        Case "XY"
                            ' Assigning the geometry to IPoint is a COM interface cast. A
                            ' non-point shape throws here, which goes to the Catch block with
                            ' w=13, and the function returns False after the earlier rows have
                            ' already been updated.
                            pPoint = pInGeo
                            pInFeature.Value(lFieldNum) = pPoint.X
                            pInFeature.Value(lFieldNum2) = pPoint.Y
                        Case "Z"
                            pPoint = pInGeo
                            pInFeature.Value(lFieldNum) = pPoint.Z
                        Case "M"
                            pPoint = pInGeo
                            pInFeature.Value(lFieldNum) = pPoint.M
                        Case "XYMiddle"
                            pCurve = pInGeo
                            pPoint = New ESRI.ArcGIS.Geometry.Point
                            ' With asRatio True, 0.5 means half the curve's length. For example,
                            ' on a 100-unit line the point lies 50 units from the start. The
                            ' result is written into the Point object created on the line above,
                            ' which is why that object must exist first.
                            pCurve.QueryPoint(esriSegmentExtension.esriNoExtension, 0.5, True, pPoint)
                            pInFeature.Value(lFieldNum) = pPoint.X
                            pInFeature.Value(lFieldNum2) = pPoint.Y
                        Case "XYStart"
                            pCurve = pInGeo
                            ' FromPoint is the first vertex of the curve and ToPoint is the last,
                            ' so these tasks follow the curve's digitized direction.
                            pPoint = pCurve.FromPoint
                            pInFeature.Value(lFieldNum) = pPoint.X
                            pInFeature.Value(lFieldNum2) = pPoint.Y
                        Case "XYEnd"
                            pCurve = pInGeo
                            pPoint = pCurve.ToPoint
                            pInFeature.Value(lFieldNum) = pPoint.X
                            pInFeature.Value(lFieldNum2) = pPoint.Y
                        Case "Length"
                            pCurve = pInGeo
                            ' ICurve.Length gives the line length for polylines and the boundary
                            ' perimeter for polygons.
                            pInFeature.Value(lFieldNum) = pCurve.Length
                        Case "XYCenter"
                            pPolygon = pInGeo
                            pArea = pPolygon
                            ' Centroid is the centre of gravity of the area and can fall outside a
                            ' concave or multipart polygon. XYLabel uses LabelPoint, which lies
                            ' inside the polygon.
                            pPoint = pArea.Centroid
                            pInFeature.Value(lFieldNum) = pPoint.X
                            pInFeature.Value(lFieldNum2) = pPoint.Y
                        Case "XYLabel"
                            pPolygon = pInGeo
                            pArea = pPolygon
                            pPoint = pArea.LabelPoint
                            ' When no label point is returned, the X and Y fields are left
                            ' unchanged, but the feature is still written back below.
                            If Not pPoint Is Nothing Then
                                pInFeature.Value(lFieldNum) = pPoint.X
                                pInFeature.Value(lFieldNum2) = pPoint.Y
                            End If
                        Case "Area"
                            pPolygon = pInGeo
                            pArea = pPolygon
                            pInFeature.Value(lFieldNum) = pArea.Area
                    End Select
                    ' UpdateFeature must come after the values are set, because it is the call
                    ' that stores the changed row through the cursor.
                    pFCursor.UpdateFeature(pInFeature)
                End If
                pInFeature = pFCursor.NextFeature
                i += 1
            Loop
            w = 2

            ET_CalcGeomFieldSimple = True
        Catch exc As Exception
            ' Inside a VB Catch block, Err.Description holds the exception's message. The version
            ' string is appended to it, and the w marker in the path shows which stage failed.
            sMessage = Err.Description & ETCommon.ETO_GetVerString()
            sPath = "ET_CalcGeomFieldSimple w=" & CStr(w)
            ETLogs.ETO_WriteLogEntry(sMessage, sPath, False)
            ET_CalcGeomFieldSimple = False
        Finally
            ' Runs on success, on failure and after any early Exit Function. pFCursor starts as
            ' Nothing, so it has a defined value even when validation fails before Update is
            ' called.
            ET_ReleaseObject(pFCursor)
        End Try
    End Function

    'Simple calculate based on string expression
    Friend Function ET_CalcFieldSimple(ByVal pInFC As IFeatureClass, _
                                       ByVal sField As String, _
                                       ByVal sDo As String, _
                                       ByVal sTit As String, _
                                       ByVal sDesc As String) As Boolean
        ' Fills one text field by joining the values of the fields listed in sDo, separated by
        ' "|". Names that are not found are skipped, and null values become "0" or an empty string
        ' depending on the field type.
        Dim lFieldNum As Integer
        Dim lFieldNum1 As Integer
        Dim sField1() As String
        Dim pInFeature As IFeature
        Dim pFCursor As IFeatureCursor = Nothing
        Dim lCount As Long
        Dim sTmpStr As String
        Dim sTmpStr1 As String
        Dim i As Integer
        Dim sNomF As String
        Dim iCount As Integer
        Dim iFeatCount As Integer
        Dim sMessage As String, sPath As String

        ET_CalcFieldSimple = False

        Try
            lFieldNum = pInFC.FindField(sField) 'Get field index
            If lFieldNum = -1 Then ET_CalcFieldSimple = False

            'Get list of fields to concatenate
            sField1 = Split(sDo, "|")
            iFeatCount = pInFC.FeatureCount(Nothing)
            ' Same stage codes as the geometry function: 11, 12, 13 and 2 show how far the run got
            ' when an error is logged.
            lCount = 11
            pFCursor = pInFC.Update(Nothing, False)
            pInFeature = pFCursor.NextFeature
            iCount = 0
            lCount = 12

            'loop
            Do Until pInFeature Is Nothing
                lCount = 13
                sTmpStr = ""
                For i = 0 To UBound(sField1)
                    sNomF = sField1(i)
                    ' The index is looked up again for each name on each feature. A name that is
                    ' not found adds nothing to the result and causes no error.
                    lFieldNum1 = pInFC.FindField(sNomF) 'Concatinate Fields
                    If lFieldNum1 <> -1 Then
                        If IsDBNull(pInFeature.Value(lFieldNum1)) Then
                            ' In the esriFieldType enumeration the numeric types come before
                            ' esriFieldTypeString, so a null numeric value becomes "0" and a null
                            ' value of any later type becomes an empty string.
                            If (pInFC.Fields.Field(lFieldNum1).Type < esriFieldType.esriFieldTypeString) Then
                                sTmpStr1 = "0"
                            Else
                                sTmpStr1 = ""
                            End If
                        Else
                            ' Values that are not null are converted with ToString, so numbers and
                            ' dates follow the current culture's default formatting.
                            sTmpStr1 = (pInFeature.Value(lFieldNum1)).ToString
                        End If
                        sTmpStr = sTmpStr & sTmpStr1
                    End If
                Next i
                ' The joined string is assigned as it is, so the target field must accept text of
                ' that length and type.
                pInFeature.Value(lFieldNum) = sTmpStr
                pFCursor.UpdateFeature(pInFeature)
                pInFeature = pFCursor.NextFeature
                iCount = iCount + 1
            Loop
            lCount = 2

            ET_CalcFieldSimple = True
            ' Exit Function inside Try still runs the Finally block, so the cursor is released on
            ' this path as well.
            Exit Function
        Catch exc As Exception
            sMessage = Err.Description & ETCommon.ETO_GetVerString()
            sPath = "ET_CalcFieldSimple w=" & CStr(lCount)
            ETLogs.ETO_WriteLogEntry(sMessage, sPath, False)
            ET_CalcFieldSimple = False
        Finally
            ET_ReleaseObject(pFCursor)
        End Try
    End Function

    'Simple calculate via constant value
    Friend Function ET_CalcFieldValueSimple(ByVal pInFC As IFeatureClass, _
                                       ByVal sField As String, _
                                       ByVal val As Object, _
                                       ByVal sTit As String, _
                                       ByVal sDesc As String) As Boolean
        ' Writes the same value, val, into one field of every feature, whatever that feature's
        ' current value is.
        Dim lFieldNum As Integer
        Dim pInFeature As IFeature
        Dim pFCursor As IFeatureCursor = Nothing
        Dim lCount As Integer
        Dim iCount As Integer
        Dim iFeatCount As Integer
        Dim iStep As Integer
        Dim sMessage As String, sPath As String

        ET_CalcFieldValueSimple = False

        Try
            lFieldNum = pInFC.FindField(sField) 'Get field index
            If lFieldNum = -1 Then ET_CalcFieldValueSimple = False
            iFeatCount = pInFC.FeatureCount(Nothing)

            iStep = ET_GetStep(iFeatCount)

            lCount = 11
            pFCursor = pInFC.Update(Nothing, False)
            pInFeature = pFCursor.NextFeature
            iCount = 0
            lCount = 12

            'loop
            Do Until pInFeature Is Nothing
                ' The value is passed straight to the field. If val cannot be stored in that field
                ' type, the call throws, the error is logged with stage 12, and the function
                ' returns False.
                pInFeature.Value(lFieldNum) = val
                pFCursor.UpdateFeature(pInFeature)
                pInFeature = pFCursor.NextFeature
                iCount = iCount + 1
            Loop
            lCount = 2

            ET_CalcFieldValueSimple = True

        Catch exc As Exception
            sMessage = Err.Description & ETCommon.ETO_GetVerString()
            sPath = "ET_CalcFieldValueSimple w=" & CStr(lCount)
            ETLogs.ETO_WriteLogEntry(sMessage, sPath, False)
            ET_CalcFieldValueSimple = False
        Finally
            ET_ReleaseObject(pFCursor)
        End Try
    End Function

    'Recalculate values
    Friend Function ET_RecalcFieldValues(ByVal pInFC As IFeatureClass, _
                                       ByVal sField As String, _
                                       ByVal sOldVal As String, _
                                       ByVal sNewVal As String, _
                                       ByRef iReplaced As Integer, _
                                       ByVal sTit As String, _
                                       ByVal sDesc As String) As Boolean
        ' Replaces exact matches of sOldVal with sNewVal in one field. It adds the number of
        ' replacements to iReplaced, which the caller passes in.
        Dim lFieldNum As Integer
        Dim pInFeature As IFeature
        Dim pFCursor As IFeatureCursor = Nothing
        Dim lCount As Integer
        Dim iCount As Integer
        Dim iFeatCount As Integer
        Dim sMessage As String, sPath As String

        ET_RecalcFieldValues = False

        Try
            lFieldNum = pInFC.FindField(sField) 'Get field index
            If lFieldNum = -1 Then ET_RecalcFieldValues = False
            iFeatCount = pInFC.FeatureCount(Nothing)

            lCount = 11
            pFCursor = pInFC.Update(Nothing, False)
            pInFeature = pFCursor.NextFeature
            iCount = 0
            lCount = 12

            'loop
            Do Until pInFeature Is Nothing
                ' The stored value is converted to a string and trimmed before the comparison. For
                ' example, " A1 " matches sOldVal "A1", but "a1" matches only if the project's
                ' string comparison ignores case.
                If Trim((pInFeature.Value(lFieldNum)).ToString) = sOldVal Then
                    ' iReplaced is passed ByRef and only ever increased, so the caller must set it
                    ' to 0 first if only this run is to be counted.
                    iReplaced += 1
                    ' sNewVal is written as a string, so the field must accept text, or a string
                    ' the field type can convert.
                    pInFeature.Value(lFieldNum) = sNewVal
                End If

                ' Every feature is written back, whether or not its value was replaced.
                pFCursor.UpdateFeature(pInFeature)
                pInFeature = pFCursor.NextFeature
                iCount = iCount + 1
            Loop
            lCount = 2

            ET_RecalcFieldValues = True

        Catch exc As Exception
            sMessage = Err.Description & ETCommon.ETO_GetVerString()
            sPath = "ET_RecalcFieldValues w=" & CStr(lCount)
            ETLogs.ETO_WriteLogEntry(sMessage, sPath, False)
            ET_RecalcFieldValues = False
        Finally
            ET_ReleaseObject(pFCursor)
        End Try
    End Function

    'Calculate Geometry and Attribute values
    Friend Function ET_Calculate(ByVal pInFC As IFeatureClass, ByVal sTask As String) As Boolean
        ' Dispatches a geometry task by the feature class's shape type, and accepts only tasks
        ' that make sense for that shape. Output fields are created with fixed ET_ names, so the
        ' caller passes no field names.
        Dim sPath As String = "ET_Calculate"
        Dim sMessage As String

        Try
            ' Polylines accept XYMiddle, XYStart, XYEnd and Length. For example, "Area" on a
            ' polyline class is logged as an incorrect task and returns False without opening a
            ' cursor.
            If (pInFC.ShapeType = esriGeometryType.esriGeometryPolyline) Then
                If ((sTask = "XYMiddle") Or (sTask = "XYStart") Or _
                 (sTask = "XYEnd") Or (sTask = "Length")) Then
                    ET_Calculate = ET_CalculatePolyline(pInFC, sTask)
                Else
                    sMessage = "Incorrect task"
                    ETLogs.ETO_WriteLogEntry(sMessage, sPath, True)
                    ET_Calculate = False
                End If
            ElseIf (pInFC.ShapeType = esriGeometryType.esriGeometryPolygon) Then
                ' Polygons accept the curve tasks except XYEnd, and add XYCenter, XYLabel and
                ' Area. For a polygon, XYStart gives the first vertex of its boundary.
                If ((sTask = "XYMiddle") Or (sTask = "XYStart") Or (sTask = "XYCenter") Or _
                 (sTask = "XYLabel") Or (sTask = "Area") Or (sTask = "Length")) Then
                    ET_Calculate = ET_CalculatePolygon(pInFC, sTask)
                Else
                    sMessage = "Incorrect task"
                    ETLogs.ETO_WriteLogEntry(sMessage, sPath, True)
                    ET_Calculate = False
                End If
            ElseIf (pInFC.ShapeType = esriGeometryType.esriGeometryPoint) Then
                ' Point classes accept only XY, Z and M; the Z and M checks happen later in
                ' ET_CalcGeomField.
                If ((sTask = "XY") Or (sTask = "Z") Or _
                  (sTask = "M")) Then
                    ET_Calculate = ET_CalculatePoint(pInFC, sTask)
                Else
                    sMessage = "Incorrect task"
                    ETLogs.ETO_WriteLogEntry(sMessage, sPath, True)
                    ET_Calculate = False
                End If
            Else
                ' Shape types other than point, polyline and polygon, such as multipoint, are
                ' rejected here.
                sMessage = "Incorrect shape type"
                ETLogs.ETO_WriteLogEntry(sMessage, sPath, True)
                ET_Calculate = False
            End If
        Catch exc As Exception
            sMessage = Err.Description & ETCommon.ETO_GetVerString()
            ETLogs.ETO_WriteLogEntry(sMessage, sPath, True)
            ET_Calculate = False
        End Try
    End Function

    'Calculate geometry for polylines
    Friend Function ET_CalculatePolyline(ByVal pFeatureClass As IFeatureClass, ByVal sTask As String) As Boolean
        ' Makes sure the output fields for a polyline task exist, then fills them.
        Dim sMessage As String
        Dim sPath As String

        Try
            ' Each field is added only when FindField reports it is missing, so running the same
            ' task again reuses the existing field and overwrites its values.
            Select Case sTask
                Case "XYMiddle"
                    If pFeatureClass.FindField("ET_XMiddle") = -1 Then
                        ET_AddField(pFeatureClass, "ET_XMiddle", "dbl", 12, 4, "", 0)
                    End If
                    If pFeatureClass.FindField("ET_YMiddle") = -1 Then
                        ET_AddField(pFeatureClass, "ET_YMiddle", "dbl", 12, 4, "", 0)
                    End If
                Case "XYStart"
                    If pFeatureClass.FindField("ET_XStart") = -1 Then
                        ET_AddField(pFeatureClass, "ET_XStart", "dbl", 12, 4, "", 0)
                    End If
                    If pFeatureClass.FindField("ET_YStart") = -1 Then
                        ET_AddField(pFeatureClass, "ET_YStart", "dbl", 12, 4, "", 0)
                    End If
                Case "XYEnd"
                    If pFeatureClass.FindField("ET_XEnd") = -1 Then
                        ET_AddField(pFeatureClass, "ET_XEnd", "dbl", 12, 4, "", 0)
                    End If
                    If pFeatureClass.FindField("ET_YEnd") = -1 Then
                        ET_AddField(pFeatureClass, "ET_YEnd", "dbl", 12, 4, "", 0)
                    End If
                Case "Length"
                    If pFeatureClass.FindField("ET_Length") = -1 Then
                        ET_AddField(pFeatureClass, "ET_Length", "dbl", 12, 4, "", 0)
                    End If
            End Select
            ' The result comes from ET_CalcGeomField, which looks up these same field names. A
            ' task added here therefore also needs a matching case there.
            ET_CalculatePolyline = ET_CalcGeomField(pFeatureClass, sTask)
        Catch exc As Exception
            sMessage = Err.Description & ETCommon.ETO_GetVerString()
            sPath = "ET_CalculatePolyline"
            ETLogs.ETO_WriteLogEntry(sMessage, sPath, False)
            ET_CalculatePolyline = False
        End Try
    End Function

    'Calculate geometry for polygons
    Friend Function ET_CalculatePolygon(ByVal pFeatureClass As IFeatureClass, ByVal sTask As String) As Boolean
        ' Makes sure the output fields for a polygon task exist, then fills them.
        Dim sMessage As String
        Dim sPath As String

        Try
            Select Case sTask
                Case "XYMiddle"
                    If pFeatureClass.FindField("ET_XMiddle") = -1 Then
                        ET_AddField(pFeatureClass, "ET_XMiddle", "dbl", 12, 4, "", 0)
                    End If
                    If pFeatureClass.FindField("ET_YMiddle") = -1 Then
                        ET_AddField(pFeatureClass, "ET_YMiddle", "dbl", 12, 4, "", 0)
                    End If
                Case "XYStart"
                    If pFeatureClass.FindField("ET_XStart") = -1 Then
                        ET_AddField(pFeatureClass, "ET_XStart", "dbl", 12, 4, "", 0)
                    End If
                    If pFeatureClass.FindField("ET_YStart") = -1 Then
                        ET_AddField(pFeatureClass, "ET_YStart", "dbl", 12, 4, "", 0)
                    End If
                Case "XYCenter"
                    If pFeatureClass.FindField("ET_XCenter") = -1 Then
                        ET_AddField(pFeatureClass, "ET_XCenter", "dbl", 12, 4, "", 0)
                    End If
                    If pFeatureClass.FindField("ET_YCenter") = -1 Then
                        ET_AddField(pFeatureClass, "ET_YCenter", "dbl", 12, 4, "", 0)
                    End If
                Case "XYLabel"
                    If pFeatureClass.FindField("ET_XLabel") = -1 Then
                        ET_AddField(pFeatureClass, "ET_XLabel", "dbl", 12, 4, "", 0)
                    End If
                    If pFeatureClass.FindField("ET_YLabel") = -1 Then
                        ET_AddField(pFeatureClass, "ET_YLabel", "dbl", 12, 4, "", 0)
                    End If
                Case "Area"
                    If pFeatureClass.FindField("ET_Area") = -1 Then
                        ET_AddField(pFeatureClass, "ET_Area", "dbl", 12, 4, "", 0)
                    End If
                ' Length on a polygon goes into ET_Length, the same field name the polyline path
                ' uses, and holds the perimeter.
                Case "Length"
                    If pFeatureClass.FindField("ET_Length") = -1 Then
                        ET_AddField(pFeatureClass, "ET_Length", "dbl", 12, 4, "", 0)
                    End If
            End Select
            ' The field names created above must match the names ET_CalcGeomField looks up for the
            ' same task.
            ET_CalculatePolygon = ET_CalcGeomField(pFeatureClass, sTask)
        Catch exc As Exception
            sMessage = Err.Description & ETCommon.ETO_GetVerString()
            sPath = "ET_CalculatePolygon"
            ETLogs.ETO_WriteLogEntry(sMessage, sPath, False)
            ET_CalculatePolygon = False
        End Try
    End Function

    'Calculate geometry for points
    Friend Function ET_CalculatePoint(ByVal pFeatureClass As IFeatureClass, ByVal sTask As String) As Boolean
        ' Makes sure the output fields for a point task exist, then fills them.
        Dim sMessage As String
        Dim sPath As String

        Try
            Select Case sTask
                Case "XY"
                    If pFeatureClass.FindField("ET_X") = -1 Then
                        ET_AddField(pFeatureClass, "ET_X", "dbl", 12, 4, "", 0)
                    End If
                    If pFeatureClass.FindField("ET_Y") = -1 Then
                        ET_AddField(pFeatureClass, "ET_Y", "dbl", 12, 4, "", 0)
                    End If
                ' ET_Z and ET_M are created even when the class has no Z or M values.
                ' ET_CalcGeomField then logs the missing dimension and returns False, leaving the
                ' new field empty.
                Case "Z"
                    If pFeatureClass.FindField("ET_Z") = -1 Then
                        ET_AddField(pFeatureClass, "ET_Z", "dbl", 12, 4, "", 0)
                    End If
                Case "M"
                    If pFeatureClass.FindField("ET_M") = -1 Then
                        ET_AddField(pFeatureClass, "ET_M", "dbl", 12, 4, "", 0)
                    End If
            End Select
            ' Point tasks are filled by the same shared function as the line and polygon tasks.
            ET_CalculatePoint = ET_CalcGeomField(pFeatureClass, sTask)
        Catch exc As Exception
            sMessage = Err.Description & ETCommon.ETO_GetVerString()
            sPath = "ET_CalculatePoint"
            ETLogs.ETO_WriteLogEntry(sMessage, sPath, False)
            ET_CalculatePoint = False
        End Try
    End Function

    'Calculate geometry field
    Friend Function ET_CalcGeomField(ByVal pInFC As IFeatureClass, _
                                     ByVal sDo As String) As Boolean
        ' Does the same per-feature calculation as ET_CalcGeomFieldSimple, but finds its output
        ' fields by fixed ET_ names. iX holds the single or X field and iY the Y field.
        Dim pFCursor As IFeatureCursor = Nothing
        Dim pCount As Integer
        Dim lCount As Integer
        Dim iX As Integer, iY As Integer, i As Integer
        Dim pInFeature As IFeature
        Dim pInGeo As IGeometry
        Dim pArea As IArea
        Dim pCurve As ICurve
        Dim pPoint As IPoint
        Dim pPolygon As IPolygon
        Dim sMessage As String
        Dim sPath As String
        Dim sMsgTitle As String

        ET_CalcGeomField = False

        Try
            sMessage = "ET GeoWizards ==> ET_Calculate Geometry"
            sMsgTitle = "Calculating....."

            'Set field index
            Select Case sDo
                ' Both indexes must resolve before any row is read. A missing field is logged and
                ' the function returns False before the cursor opens.
                Case "XY"
                    iX = pInFC.FindField("ET_X")
                    iY = pInFC.FindField("ET_Y")
                    If ((iX = -1) Or (iY = -1)) Then
                        sMsgTitle = "Required field not found!"
                        sMessage = "ET_CalcGeomField"
                        ETLogs.ETO_WriteLogEntry(sMsgTitle, sMessage, False)
                        ET_CalcGeomField = False
                        Exit Function
                    End If
                Case "Z"
                    ' Z or M support is checked before looking for the field, so a class without Z
                    ' reports that reason rather than a missing field.
                    If ET_FCHasZ(pInFC) Then
                        iX = pInFC.FindField("ET_Z")
                        If iX = -1 Then
                            sMsgTitle = "Required field not found!"
                            sMessage = "ET_CalcGeomField"
                            ETLogs.ETO_WriteLogEntry(sMsgTitle, sMessage, False)
                            ET_CalcGeomField = False
                            Exit Function
                        End If
                    Else
                        sMsgTitle = "The input feature class does not have Z"
                        sMessage = "ET_CalcGeomField"
                        ETLogs.ETO_WriteLogEntry(sMsgTitle, sMessage, False)
                        ET_CalcGeomField = False
                        Exit Function
                    End If
                Case "M"
                    If ET_FCHasM(pInFC) Then
                        iX = pInFC.FindField("ET_M")
                        If iX = -1 Then
                            sMsgTitle = "Required field not found!"
                            sMessage = "ET_CalcGeomField"
                            ETLogs.ETO_WriteLogEntry(sMsgTitle, sMessage, False)
                            ET_CalcGeomField = False
                            Exit Function
                        End If
                    Else
                        sMsgTitle = "The input feature class does not have M"
                        sMessage = "ET_CalcGeomField"
                        ETLogs.ETO_WriteLogEntry(sMsgTitle, sMessage, False)
                        ET_CalcGeomField = False
                        Exit Function
                    End If
                Case "XYMiddle"
                    iX = pInFC.FindField("ET_XMiddle")
                    iY = pInFC.FindField("ET_YMiddle")
                    If ((iX = -1) Or (iY = -1)) Then
                        sMsgTitle = "Required field not found!"
                        sMessage = "ET_CalcGeomField"
                        ETLogs.ETO_WriteLogEntry(sMsgTitle, sMessage, False)
                        ET_CalcGeomField = False
                        Exit Function
                    End If
                Case "XYStart"
                    iX = pInFC.FindField("ET_XStart")
                    iY = pInFC.FindField("ET_YStart")
                    If ((iX = -1) Or (iY = -1)) Then
                        sMsgTitle = "Required field not found!"
                        sMessage = "ET_CalcGeomField"
                        ETLogs.ETO_WriteLogEntry(sMsgTitle, sMessage, False)
                        ET_CalcGeomField = False
                        Exit Function
                    End If
                Case "XYEnd"
                    iX = pInFC.FindField("ET_XEnd")
                    iY = pInFC.FindField("ET_YEnd")
                    If ((iX = -1) Or (iY = -1)) Then
                        sMsgTitle = "Required field not found!"
                        sMessage = "ET_CalcGeomField"
                        ETLogs.ETO_WriteLogEntry(sMsgTitle, sMessage, False)
                        ET_CalcGeomField = False
                        Exit Function
                    End If
                Case "Length"
                    iX = pInFC.FindField("ET_Length")
                    If iX = -1 Then
                        sMsgTitle = "Required field not found!"
                        sMessage = "ET_CalcGeomField"
                        ETLogs.ETO_WriteLogEntry(sMsgTitle, sMessage, False)
                        ET_CalcGeomField = False
                        Exit Function
                    End If
                Case "XYCenter"
                    iX = pInFC.FindField("ET_XCenter")
                    iY = pInFC.FindField("ET_YCenter")
                    If ((iX = -1) Or (iY = -1)) Then
                        sMsgTitle = "Required field not found!"
                        sMessage = "ET_CalcGeomField"
                        ETLogs.ETO_WriteLogEntry(sMsgTitle, sMessage, False)
                        ET_CalcGeomField = False
                        Exit Function
                    End If
                Case "XYLabel"
                    iX = pInFC.FindField("ET_XLabel")
                    iY = pInFC.FindField("ET_YLabel")
                    If ((iX = -1) Or (iY = -1)) Then
                        sMsgTitle = "Required field not found!"
                        sMessage = "ET_CalcGeomField"
                        ETLogs.ETO_WriteLogEntry(sMsgTitle, sMessage, False)
                        ET_CalcGeomField = False
                        Exit Function
                    End If
                Case "Area"
                    iX = pInFC.FindField("ET_Area")
                    If iX = -1 Then
                        sMsgTitle = "Required field not found!"
                        sMessage = "ET_CalcGeomField"
                        ETLogs.ETO_WriteLogEntry(sMsgTitle, sMessage, False)
                        ET_CalcGeomField = False
                        Exit Function
                    End If
            End Select

            'Count
            pCount = pInFC.FeatureCount(Nothing)
            ' lCount plays the same role as w above: 11, 12, 13 or 2 is written into the log path
            ' to locate a failure.
            lCount = 11
            pFCursor = pInFC.Update(Nothing, False)
            pInFeature = pFCursor.NextFeature
            i = 0
            lCount = 12

            'loop
            Do Until pInFeature Is Nothing
                lCount = 13
                pInGeo = pInFeature.Shape
                ' Empty shapes are neither computed nor written back, so their fields keep any
                ' values from a previous run.
                If pInGeo.IsEmpty = False Then

                    Select Case sDo
                        Case "XY"
                            pPoint = pInGeo
                            pInFeature.Value(iX) = pPoint.X
                            pInFeature.Value(iY) = pPoint.Y
                        Case "Z"
                            pPoint = pInGeo
                            pInFeature.Value(iX) = pPoint.Z
                        Case "M"
                            pPoint = pInGeo
                            pInFeature.Value(iX) = pPoint.M
                        Case "XYMiddle"
                            pCurve = pInGeo
                            pPoint = New ESRI.ArcGIS.Geometry.Point
                            ' Takes the point at half the length. For example, a two-segment line
                            ' of 30 and 70 units gives a point 20 units along the second segment.
                            pCurve.QueryPoint(esriSegmentExtension.esriNoExtension, 0.5, True, pPoint)
                            pInFeature.Value(iX) = pPoint.X
                            pInFeature.Value(iY) = pPoint.Y
                        Case "XYStart"
                            pCurve = pInGeo
                            pPoint = pCurve.FromPoint
                            pInFeature.Value(iX) = pPoint.X
                            pInFeature.Value(iY) = pPoint.Y
                        Case "XYEnd"
                            pCurve = pInGeo
                            pPoint = pCurve.ToPoint
                            pInFeature.Value(iX) = pPoint.X
                            pInFeature.Value(iY) = pPoint.Y
                        Case "Length"
                            pCurve = pInGeo
                            pInFeature.Value(iX) = pCurve.Length
                        Case "XYCenter"
                            pPolygon = pInGeo
                            pArea = pPolygon
                            pPoint = pArea.Centroid
                            pInFeature.Value(iX) = pPoint.X
                            pInFeature.Value(iY) = pPoint.Y
                        Case "XYLabel"
                            pPolygon = pInGeo
                            pArea = pPolygon
                            pPoint = pArea.LabelPoint
                            ' A missing label point leaves ET_XLabel and ET_YLabel unchanged for
                            ' that feature.
                            If Not pPoint Is Nothing Then
                                pInFeature.Value(iX) = pPoint.X
                                pInFeature.Value(iY) = pPoint.Y
                            End If
                        Case "Area"
                            pPolygon = pInGeo
                            pArea = pPolygon
                            pInFeature.Value(iX) = pArea.Area
                    End Select
                    ' The row is stored only after all of its fields for this task have been set.
                    pFCursor.UpdateFeature(pInFeature)
                End If
                pInFeature = pFCursor.NextFeature
                i += 1
            Loop
            lCount = 2

            ET_CalcGeomField = True
        Catch exc As Exception
            sMessage = Err.Description & ETCommon.ETO_GetVerString()
            ' The stage number is added to the function name so the log shows where the failure
            ' happened.
            sPath = "ET_CalcGeomField w=" & lCount.ToString
            ETLogs.ETO_WriteLogEntry(sMessage, sPath, False)
            ET_CalcGeomField = False
        Finally
            ET_ReleaseObject(pFCursor)
        End Try
    End Function

    'Copy the feature OID into a field
    Friend Function ET_CalcFieldOID(ByVal pInFC As IFeatureClass, _
                                ByVal sField As String, _
                                ByVal sTit As String, _
                                ByVal sDesc As String) As Boolean
        ' Copies each feature's object ID into the named field, one row at a time through the
        ' update cursor.
        Dim lFieldNum As Integer
        Dim pInFeature As IFeature
        Dim pFCursor As IFeatureCursor = Nothing
        Dim lCount As Long
        Dim iCount As Integer
        Dim iFeatCount As Integer
        Dim sMessage As String, sPath As String

        ET_CalcFieldOID = False

        Try
            lFieldNum = pInFC.FindField(sField) 'Get field index
            If lFieldNum = -1 Then ET_CalcFieldOID = False
            iFeatCount = pInFC.FeatureCount(Nothing)
            lCount = 11
            pFCursor = pInFC.Update(Nothing, False)
            pInFeature = pFCursor.NextFeature
            iCount = 0
            lCount = 12

            'loop
            Do Until pInFeature Is Nothing
                lCount = 13
                ' For example, the feature with OID 57 gets 57 in the target field, so the field
                ' must hold integers in the OID range.
                pInFeature.Value(lFieldNum) = pInFeature.OID
                pFCursor.UpdateFeature(pInFeature)
                pInFeature = pFCursor.NextFeature
                iCount = iCount + 1
            Loop
            lCount = 2

            ' Reaching this line means every row was written without an exception.
            ET_CalcFieldOID = True
            Exit Function
        Catch exc As Exception
            sMessage = Err.Description & ETCommon.ETO_GetVerString()
            sPath = "ET_CalcFieldOID w=" & CStr(lCount)
            ETLogs.ETO_WriteLogEntry(sMessage, sPath, False)
            ET_CalcFieldOID = False
        Finally
            ET_ReleaseObject(pFCursor)
        End Try
    End Function

End Module
