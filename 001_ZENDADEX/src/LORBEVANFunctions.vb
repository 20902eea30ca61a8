' Writes measurements and coordinates into attribute fields of an ArcObjects feature class. Two
' functions store each polygon's area or each curve's length. Three store coordinates: for a
' point, for a position along a polyline, and for a polygon's label point or centroid. Every
' function follows the same order: read the dataset's spatial reference, refuse an empty class,
' find or create the output fields, then update each feature through an update cursor. Each
' returns True on success, or False with a text in sMessage, and the cursor is released in a
' Finally block whichever way the function exits.
Imports System.Runtime.InteropServices
Imports ESRI.ArcGIS.Geodatabase
Imports ESRI.ArcGIS.Geometry
Imports ESRI.ArcGIS.esriSystem
Imports ZENDADEX.UsedInGP
Imports System.Windows.Forms

Module LORBEVANFunctions

#Region "Calculate Geometry"

    ''' <summary>
    ''' Stores each polygon's area in sAreaField, creating the field as a double if it is missing.
    ''' The area is measured in pCalcSRef when one is given, otherwise in the dataset's own spatial
    ''' reference. The raw area is multiplied by the square of the meters-per-unit factor and then
    ''' passed through ET_ConvertArea with sOutUnit. For example, an area of 8 with a factor of 0.5
    ''' becomes 8 × 0.5 × 0.5 = 2 before conversion.
    ''' </summary>
    Friend Function ET_CalcArea(ByRef pInFeatureClass As IFeatureClass, ByRef pCalcSRef As ISpatialReference, ByRef sOutUnit As String, _
                          ByRef sAreaField As String, ByRef sMessage As String) As Boolean
        Dim pFCursor As IFeatureCursor = Nothing
        Try
            Dim sFCName As String = "ET GeoWizards ==> Calculate Area"
            Dim i As Integer
            Dim lAreaFieldIndex As Integer

            Dim pGDS As IGeoDataset
            Dim pInSRef As ISpatialReference = Nothing
            Dim pArea As IArea
            Dim pClone As IClone
            Dim pFeature As IFeature
            Dim lFCount As Integer

            Dim pGeom As IGeometry
            Dim dVal As Double
            Dim dVal2 As Double
            Dim dArea As Double
            Dim pPolygon As IPolygon
            Dim dMPU As Double

            pGDS = Nothing
            pInSRef = Nothing

            pGDS = DirectCast(pInFeatureClass, IGeoDataset)
            pInSRef = pGDS.SpatialReference

            ' The factor must come from the reference the area is measured in. When the geometry
            ' is projected to pCalcSRef, its units are pCalcSRef's, so using the input reference's
            ' factor would scale the result wrongly.
            If pCalcSRef IsNot Nothing Then
                dMPU = ET_GetMetersPerUnit(pCalcSRef)
            Else
                dMPU = ET_GetMetersPerUnit(pInSRef)
            End If

            ' A Nothing filter counts every feature. An empty class ends the run with False before
            ' any field is added.
            lFCount = pInFeatureClass.FeatureCount(Nothing)

            If lFCount = 0 Then
                sMessage = "No features found"
                Return False
            End If

            lAreaFieldIndex = pInFeatureClass.FindField(sAreaField)
            If lAreaFieldIndex = -1 Then
                ET_AddField(pInFeatureClass, sAreaField, "dbl", 16, 5, "t", 0)
            End If

            lAreaFieldIndex = pInFeatureClass.FindField(sAreaField)

            ' A Nothing filter visits every row, and recycling is False so each NextFeature
            ' returns its own feature object. Every visited feature is written back, including
            ' ones that get a zero.
            pFCursor = pInFeatureClass.Update(Nothing, False)
            pFeature = pFCursor.NextFeature

            Do Until pFeature Is Nothing
                If Not pFeature Is Nothing Then
                    ' dArea is reset for each feature, so an empty polygon is stored as 0 rather
                    ' than keeping the previous feature's area.
                    dArea = 0
                    pPolygon = DirectCast(pFeature.Shape, IPolygon)
                    pClone = DirectCast(pPolygon, IClone)
                    ' The measurement is taken on a clone. Projecting the clone leaves
                    ' pFeature.Shape, which is later saved by UpdateFeature, in its original
                    ' coordinates.
                    pGeom = DirectCast(pClone.Clone, IGeometry)

                    If Not pPolygon.IsEmpty Then
                        If pCalcSRef IsNot Nothing Then
                            ' The clone's spatial reference is set to the dataset's before
                            ' projecting, so Project knows which system it is converting from.
                            pGeom.SpatialReference = pInSRef
                            pGeom.Project(pCalcSRef)
                        End If

                        pArea = DirectCast(pGeom, IArea)
                        dVal = pArea.Area
                        dVal2 = dVal * dMPU * dMPU
                        dArea = ET_ConvertArea(dVal2, sOutUnit)
                    End If
                End If

                ' The value is written for every feature, empty or not, and saved immediately
                ' through the cursor.
                pFeature.Value(lAreaFieldIndex) = dArea
                pFCursor.UpdateFeature(pFeature)

                pFeature = pFCursor.NextFeature()
                i = i + 1
            Loop
            Return True
        Catch ex As Exception
            sMessage = Err.Description
            Return False
        Finally
            ET_ReleaseObject(CObj(pFCursor))
        End Try
    End Function

    ''' <summary>
    ''' Stores each curve's length in sLengthField, creating a double field when it is missing. It
    ''' follows the same steps as ET_CalcArea, but the length is multiplied by the meters-per-unit
    ''' factor once instead of squared. For example, a length of 8 with a factor of 0.5 gives 4,
    ''' which ET_ConvertLength then converts to sOutUnit.
    ''' </summary>
    Friend Function ET_CalcLength(ByRef pInFeatureClass As IFeatureClass, ByRef pCalcSRef As ISpatialReference, ByRef sOutUnit As String, _
                          ByRef sLengthField As String, ByRef sMessage As String) As Boolean
        Dim pFCursor As IFeatureCursor = Nothing
        Try
            Dim sFCName As String = "ET GeoWizards ==> Calculate Length"
            Dim i As Integer
            Dim lLengthFieldIndex As Integer

            Dim pGDS As IGeoDataset
            Dim pInSRef As ISpatialReference = Nothing
            Dim pClone As IClone
            Dim pCurve As ICurve
            Dim pFeature As IFeature
            Dim lFCount As Integer

            Dim pGeom As ICurve
            Dim dVal As Double
            Dim dVal2 As Double
            Dim dLen As Double
            Dim dMPU As Double

            pGDS = Nothing
            pInSRef = Nothing

            pGDS = DirectCast(pInFeatureClass, IGeoDataset)
            pInSRef = pGDS.SpatialReference

            ' As in the area calculation, the factor is taken from pCalcSRef when the curves are
            ' projected into it, otherwise from the dataset's reference.
            If pCalcSRef IsNot Nothing Then
                dMPU = ET_GetMetersPerUnit(pCalcSRef)
            Else
                dMPU = ET_GetMetersPerUnit(pInSRef)
            End If

            lFCount = pInFeatureClass.FeatureCount(Nothing)

            If lFCount = 0 Then
                sMessage = "No features found"
                Return False
            End If

            lLengthFieldIndex = pInFeatureClass.FindField(sLengthField)
            If lLengthFieldIndex = -1 Then
                ET_AddField(pInFeatureClass, sLengthField, "dbl", 16, 5, "t", 0)
            End If

            ' The field is looked up again here, because ET_AddField may have shifted the field
            ' indices.
            lLengthFieldIndex = pInFeatureClass.FindField(sLengthField)
            pFCursor = pInFeatureClass.Update(Nothing, False)
            pFeature = pFCursor.NextFeature

            Do Until pFeature Is Nothing
                If Not pFeature Is Nothing Then
                    ' Resetting dLen makes empty shapes store 0 instead of the previous feature's
                    ' length.
                    dLen = 0
                    pCurve = DirectCast(pFeature.Shape, ICurve)
                    pClone = DirectCast(pCurve, IClone)
                    ' The length is measured on a clone, so projection never alters the shape that
                    ' UpdateFeature saves.
                    pGeom = DirectCast(pClone.Clone, ICurve)

                    If Not pCurve.IsEmpty Then
                        If pCalcSRef IsNot Nothing Then
                            pGeom.SpatialReference = pInSRef
                            pGeom.Project(pCalcSRef)
                        End If

                        dVal = pGeom.Length
                        dVal2 = dVal * dMPU
                        dLen = ET_ConvertLength(dVal2, sOutUnit)
                    End If
                End If

                ' Every feature gets a value, including empty shapes, which receive 0.
                pFeature.Value(lLengthFieldIndex) = dLen
                pFCursor.UpdateFeature(pFeature)

                pFeature = pFCursor.NextFeature()
                i = i + 1
            Loop
            Return True
        Catch ex As Exception
            sMessage = Err.Description
            Return False
        Finally
            ET_ReleaseObject(CObj(pFCursor))
        End Try
    End Function

#End Region

#Region "Add Coordinates"

    ''' <summary>
    ''' Writes each point's coordinates into fields chosen by sOutUnit. "Dataset Units" writes
    ''' doubles ET_X/ET_Y in the dataset's own coordinates. "Decimal Degrees" writes doubles
    ''' ET_Lon/ET_Lat. Any other value writes strings ET_Lon/ET_Lat built by ET_GetLatLon. lPrec is
    ''' used as the scale of the double fields and is also passed to ET_GetLatLon.
    ''' </summary>
    Friend Function ET_PointCoordinates(ByRef pInFeatureClass As IFeatureClass, ByRef sOutUnit As String, ByRef bShowDirection As Boolean, _
                                 ByRef lPrec As Integer, ByRef sMessage As String) As Boolean
        Dim sFCName As String = ""
        Dim lXFieldIndex As Integer
        Dim lYFieldIndex As Integer
        Dim lFieldIndex As Integer

        Dim pGDS As IGeoDataset
        Dim pInSRef As ISpatialReference = Nothing
        Dim pOutSRef As ISpatialReference
        Dim pFeature As IFeature
        Dim pFCursor As IFeatureCursor = Nothing
        Dim lFCount As Integer
        Dim i As Integer

        Dim dX As Double
        Dim dY As Double

        Dim pPoint As IPoint
        Dim pTestField As IField

        Dim sLon As String
        Dim sLat As String
        Dim bIsLon As Boolean
        Dim bSpatialRef As Boolean

        Try
            sFCName = "ET GeoWizards ==> Point Coordinates"
            pGDS = Nothing
            pInSRef = Nothing

            pGDS = DirectCast(pInFeatureClass, IGeoDataset)
            pInSRef = pGDS.SpatialReference
            ' ET_GetGCS returns the reference to project into and may set bSpatialRef through its
            ' ByRef argument. When bSpatialRef is True, the projection step in the loop is
            ' skipped.
            pOutSRef = ET_GetGCS(pInSRef, bSpatialRef)

            ' "Dataset Units" forces bSpatialRef to True, so coordinates are stored unprojected
            ' and a missing output reference does not matter. Any other unit needs pOutSRef, and
            ' the function fails early without it.
            If sOutUnit = "Dataset Units" Then
                bSpatialRef = True
            Else
                If pOutSRef Is Nothing Then
                    sMessage = ("Could not identify the input spatial reference")
                    Return False
                End If
            End If

            lFCount = pInFeatureClass.FeatureCount(Nothing)

            If lFCount = 0 Then
                sMessage = ("No features found")
                Return False
            End If

            ' In the two numeric branches an existing field is reused without checking its type.
            ' Only the string branch below checks the type.
            If sOutUnit = "Dataset Units" Then
                lXFieldIndex = pInFeatureClass.FindField("ET_X")
                If lXFieldIndex = -1 Then
                    ET_AddField(pInFeatureClass, "ET_X", "dbl", 16, lPrec, "t", 0)
                    lXFieldIndex = pInFeatureClass.FindField("ET_X")
                End If

                lYFieldIndex = pInFeatureClass.FindField("ET_Y")
                If lYFieldIndex = -1 Then
                    ET_AddField(pInFeatureClass, "ET_Y", "dbl", 16, lPrec, "t", 0)
                    lYFieldIndex = pInFeatureClass.FindField("ET_Y")
                End If
            ElseIf sOutUnit = "Decimal Degrees" Then
                lXFieldIndex = pInFeatureClass.FindField("ET_Lon")
                If lXFieldIndex = -1 Then
                    ET_AddField(pInFeatureClass, "ET_Lon", "dbl", 16, lPrec, "t", 0)
                    lXFieldIndex = pInFeatureClass.FindField("ET_Lon")
                End If

                lYFieldIndex = pInFeatureClass.FindField("ET_Lat")
                If lYFieldIndex = -1 Then
                    ET_AddField(pInFeatureClass, "ET_Lat", "dbl", 16, lPrec, "t", 0)
                    lYFieldIndex = pInFeatureClass.FindField("ET_Lat")
                End If
            Else
                ' For the string output an existing field must already be a string field, or the
                ' function returns False. If ET_Lon was just added and ET_Lat then fails this
                ' check, the new ET_Lon field stays in the class.
                lXFieldIndex = pInFeatureClass.FindField("ET_Lon")
                If lXFieldIndex = -1 Then
                    ET_AddField(pInFeatureClass, "ET_Lon", "str", 16, 0, "t", 0)
                    lXFieldIndex = pInFeatureClass.FindField("ET_Lon")
                Else
                    pTestField = DirectCast(pInFeatureClass.Fields.Field(lXFieldIndex), IField)
                    If pTestField.Type <> esriFieldType.esriFieldTypeString Then
                        sMessage = ("Field [ET_Lon] exists and is not a string field. A string field is required for DMS calculations")
                        Return False
                    End If
                End If

                lYFieldIndex = pInFeatureClass.FindField("ET_Lat")
                If lYFieldIndex = -1 Then
                    ET_AddField(pInFeatureClass, "ET_Lat", "str", 16, 0, "t", 0)
                    lYFieldIndex = pInFeatureClass.FindField("ET_Lat")
                Else
                    pTestField = DirectCast(pInFeatureClass.Fields.Field(lYFieldIndex), IField)
                    If pTestField.Type <> esriFieldType.esriFieldTypeString Then
                        sMessage = ("Field [ET_Lat] exists and is not a string field. A string field is required for DMS calculations")
                        Return False
                    End If
                End If
            End If

            pFCursor = pInFeatureClass.Update(Nothing, False)
            pFeature = pFCursor.NextFeature

            Do Until pFeature Is Nothing
                ' ShapeCopy gives an independent point, so setting its reference and projecting it
                ' does not change the stored geometry.
                pPoint = DirectCast(pFeature.ShapeCopy, IPoint)

                ' Empty points are skipped entirely: no values are written and UpdateFeature is
                ' not called, so their fields keep whatever they held before.
                If Not pPoint.IsEmpty Then
                    If Not bSpatialRef Then
                        pPoint.SpatialReference = pInSRef
                        pPoint.Project(pOutSRef)
                    End If

                    ' Both numeric outputs store X and Y directly. The unit branch decided earlier
                    ' whether those values were projected first.
                    If sOutUnit = "Dataset Units" Or sOutUnit = "Decimal Degrees" Then
                        pFeature.Value(lXFieldIndex) = pPoint.X
                        pFeature.Value(lYFieldIndex) = pPoint.Y
                    Else
                        ' X goes into the first (longitude) field and Y into the second (latitude)
                        ' field. Each is formatted separately by ET_GetLatLon using the flag set
                        ' just before the call.
                        dX = pPoint.X
                        dY = pPoint.Y

                        bIsLon = False
                        sLon = ET_GetLatLon(dX, bIsLon, bShowDirection, lPrec)

                        bIsLon = True
                        sLat = ET_GetLatLon(dY, bIsLon, bShowDirection, lPrec)

                        pFeature.Value(lXFieldIndex) = sLon
                        pFeature.Value(lYFieldIndex) = sLat

                    End If

                    ' Only features whose point was not empty are saved back.
                    pFCursor.UpdateFeature(pFeature)
                End If

                pFeature = pFCursor.NextFeature()
                i = i + 1
            Loop
            Return True
        Catch ex As Exception
            sMessage = Err.Description
            Return False
        Finally
            ET_ReleaseObject(CObj(pFCursor))
        End Try
    End Function

    ''' <summary>
    ''' Writes the coordinates of the point lying at fraction dPos along each polyline. dPos is
    ''' passed to QueryPoint as a ratio, so 0 is the start and 1 is the end. Field names are built
    ''' from dPos, so several positions can be stored side by side in the same class. The unit
    ''' options and the field types match ET_PointCoordinates.
    ''' </summary>
    Friend Function ET_PolylineCoordinates(ByRef pInFeatureClass As IFeatureClass, ByRef dPos As Double, ByRef sOutUnit As String, ByRef bShowDirection As Boolean, _
                                 ByRef lPrec As Integer, ByRef sMessage As String) As Boolean
        Dim sFCName As String = ""
        Dim lXFieldIndex As Integer
        Dim lYFieldIndex As Integer
        Dim lFieldIndex As Integer

        Dim pGDS As IGeoDataset
        Dim pInSRef As ISpatialReference = Nothing
        Dim pOutSRef As ISpatialReference
        Dim pFeature As IFeature = Nothing
        Dim pFCursor As IFeatureCursor = Nothing
        Dim lFCount As Integer
        Dim i As Integer

        Dim dX As Double
        Dim dY As Double

        Dim pPoint As IPoint
        Dim pPolyline As IPolyline
        Dim pTestField As IField
        Dim sLon As String
        Dim sLat As String
        Dim bIsLon As Boolean
        Dim bSpatialRef As Boolean

        Try
            sFCName = "ET GeoWizards ==> Polyline Coordinates"
            pGDS = Nothing
            pInSRef = Nothing

            pGDS = DirectCast(pInFeatureClass, IGeoDataset)
            pInSRef = pGDS.SpatialReference
            pOutSRef = ET_GetGCS(pInSRef, bSpatialRef)

            ' As for points, dataset units skip projection, and the other units need a resolvable
            ' output reference.
            If sOutUnit = "Dataset Units" Then
                bSpatialRef = True
            Else
                If pOutSRef Is Nothing Then
                    sMessage = ("Could not identify the input spatial reference")
                    Return False
                End If
            End If

            ' The prefix is "P_" followed by dPos as a rounded percentage. For example, dPos 0.25
            ' gives "P_25", so the fields are P_25_X/P_25_Y or P_25_Lon/P_25_Lat. Math.Round
            ' rounds halves to even, so 0.125 gives "P_12".
            Dim sName As String = "P_" & CStr(Math.Round(dPos * 100))

            lFCount = pInFeatureClass.FeatureCount(Nothing)

            If lFCount = 0 Then
                sMessage = ("No features found")
                Return False
            End If

            ' Each field is looked up by its built name, created when missing, and then looked up
            ' again to get its index after the add.
            If sOutUnit = "Dataset Units" Then
                lXFieldIndex = pInFeatureClass.FindField(sName & "_X")
                If lXFieldIndex = -1 Then
                    ET_AddField(pInFeatureClass, sName & "_X", "dbl", 16, lPrec, "t", 0)
                    lXFieldIndex = pInFeatureClass.FindField(sName & "_X")
                End If

                lYFieldIndex = pInFeatureClass.FindField(sName & "_Y")
                If lYFieldIndex = -1 Then
                    ET_AddField(pInFeatureClass, sName & "_Y", "dbl", 16, lPrec, "t", 0)
                    lYFieldIndex = pInFeatureClass.FindField(sName & "_Y")
                End If
            ElseIf sOutUnit = "Decimal Degrees" Then
                lXFieldIndex = pInFeatureClass.FindField(sName & "_Lon")
                If lXFieldIndex = -1 Then
                    ET_AddField(pInFeatureClass, sName & "_Lon", "dbl", 16, lPrec, "t", 0)
                    lXFieldIndex = pInFeatureClass.FindField(sName & "_Lon")
                End If

                lYFieldIndex = pInFeatureClass.FindField(sName & "_Lat")
                If lYFieldIndex = -1 Then
                    ET_AddField(pInFeatureClass, sName & "_Lat", "dbl", 16, lPrec, "t", 0)
                    lYFieldIndex = pInFeatureClass.FindField(sName & "_Lat")
                End If
            Else
                ' An existing field of the wrong type stops the run before any feature is edited.
                ' A field added just before the stop remains in the class.
                lXFieldIndex = pInFeatureClass.FindField(sName & "_Lon")
                If lXFieldIndex = -1 Then
                    ET_AddField(pInFeatureClass, sName & "_Lon", "str", 16, 0, "t", 0)
                    lXFieldIndex = pInFeatureClass.FindField(sName & "_Lon")
                Else
                    pTestField = DirectCast(pInFeatureClass.Fields.Field(lXFieldIndex), IField)
                    If pTestField.Type <> esriFieldType.esriFieldTypeString Then
                        sMessage = ("Field " & sName & "_Lon exists and is not a string field. A string field is required for DMS calculations")
                        Return False
                    End If
                End If

                lYFieldIndex = pInFeatureClass.FindField(sName & "_Lat")
                If lYFieldIndex = -1 Then
                    ET_AddField(pInFeatureClass, sName & "_Lat", "str", 16, 0, "t", 0)
                    lYFieldIndex = pInFeatureClass.FindField(sName & "_Lat")
                Else
                    pTestField = DirectCast(pInFeatureClass.Fields.Field(lYFieldIndex), IField)
                    If pTestField.Type <> esriFieldType.esriFieldTypeString Then
                        sMessage = ("Field " & sName & "_Lat exists and is not a string field. A string field is required for DMS calculations")
                        Return False
                    End If
                End If
            End If

            pFCursor = pInFeatureClass.Update(Nothing, False)
            pFeature = pFCursor.NextFeature

            Do Until pFeature Is Nothing
                pPolyline = DirectCast(pFeature.Shape, IPolyline)

                If Not pPolyline.IsEmpty Then
                    ' A new point receives the result of QueryPoint. It is not tied to the
                    ' feature's shape, so projecting it leaves the stored polyline unchanged.
                    pPoint = New PointClass
                    ' esriNoExtension keeps the point on the line, and True makes dPos a fraction
                    ' of the total length. For example, 0.5 on a 10-unit line is the point 5 units
                    ' from the start.
                    pPolyline.QueryPoint(esriSegmentExtension.esriNoExtension, dPos, True, pPoint)

                    If Not pPoint.IsEmpty Then
                        ' Projection happens only when bSpatialRef is False, meaning the unit is
                        ' not dataset units and ET_GetGCS did not set the flag.
                        If Not bSpatialRef Then
                            pPoint.SpatialReference = pInSRef
                            pPoint.Project(pOutSRef)
                        End If

                        ' The numeric units store X and Y as they are. The string unit formats
                        ' them through ET_GetLatLon, and the X value goes into the _Lon field.
                        If sOutUnit = "Dataset Units" Or sOutUnit = "Decimal Degrees" Then
                            pFeature.Value(lXFieldIndex) = pPoint.X
                            pFeature.Value(lYFieldIndex) = pPoint.Y
                        Else
                            dX = pPoint.X
                            dY = pPoint.Y

                            bIsLon = False
                            sLon = ET_GetLatLon(dX, bIsLon, bShowDirection, lPrec)

                            bIsLon = True
                            sLat = ET_GetLatLon(dY, bIsLon, bShowDirection, lPrec)

                            pFeature.Value(lXFieldIndex) = sLon
                            pFeature.Value(lYFieldIndex) = sLat
                        End If

                        ' A feature is saved only when both the polyline and the queried point are
                        ' non-empty. Otherwise it is passed over without changes.
                        pFCursor.UpdateFeature(pFeature)
                    End If
                End If

                pFeature = pFCursor.NextFeature()
                i = i + 1
            Loop
            Return True
        Catch ex As Exception
            sMessage = Err.Description
            Return False
        Finally
            ET_ReleaseObject(CObj(pFCursor))
        End Try
    End Function

    ''' <summary>
    ''' Writes one point per polygon into fields prefixed "Label" when bLabel is True, or "Center"
    ''' otherwise. The label point comes from ET_GetLabelPoint and the center from IArea.Centroid.
    ''' The unit options, field handling and projection rules are the same as in
    ''' ET_PointCoordinates.
    ''' </summary>
    Friend Function ET_PolygonCoordinates(ByRef pInFeatureClass As IFeatureClass, ByRef bLabel As Boolean, ByRef sOutUnit As String, _
                                   ByRef bShowDirection As Boolean, ByRef lPrec As Integer, ByRef sMessage As String) As Boolean
        Dim sFCName As String = ""
        Dim lXFieldIndex As Integer
        Dim lYFieldIndex As Integer
        Dim lFieldIndex As Integer

        Dim pGDS As IGeoDataset
        Dim pInSRef As ISpatialReference = Nothing
        Dim pOutSRef As ISpatialReference
        Dim pFeature As IFeature
        Dim pFCursor As IFeatureCursor = Nothing
        Dim lFCount As Integer
        Dim i As Integer

        Dim dX As Double
        Dim dY As Double
        Dim pPoint As IPoint

        Dim pPolygon As IPolygon
        Dim pArea As IArea
        Dim pPolygon4 As IPolygon4
        Dim pTestField As IField
        Dim sLon As String
        Dim sLat As String
        Dim bIsLon As Boolean
        Dim bSpatialRef As Boolean

        Try
            sFCName = "ET GeoWizards ==> Polygon Coordinates"
            pGDS = Nothing
            pInSRef = Nothing

            pGDS = DirectCast(pInFeatureClass, IGeoDataset)
            pInSRef = pGDS.SpatialReference
            ' The output reference and the bSpatialRef flag come from ET_GetGCS. Dataset units
            ' then override the flag so the points are never projected.
            pOutSRef = ET_GetGCS(pInSRef, bSpatialRef)

            If sOutUnit = "Dataset Units" Then
                bSpatialRef = True
            Else
                If pOutSRef Is Nothing Then
                    sMessage = ("Could not identify the input spatial reference")
                    Return False
                End If
            End If


            ' The prefix depends only on bLabel. For example, label points in decimal degrees go
            ' to Label_Lon/Label_Lat, and centroids in dataset units go to Center_X/Center_Y.
            Dim sName As String
            If bLabel Then
                sName = "Label"
            Else
                sName = "Center"
            End If

            lFCount = pInFeatureClass.FeatureCount(Nothing)

            If lFCount = 0 Then
                sMessage = ("No features found")
                Return False
            End If

            ' The field setup repeats the point and polyline logic. Double fields use lPrec as
            ' their scale, and the string fields are type-checked when they already exist.
            If sOutUnit = "Dataset Units" Then
                lXFieldIndex = pInFeatureClass.FindField(sName & "_X")
                If lXFieldIndex = -1 Then
                    ET_AddField(pInFeatureClass, sName & "_X", "dbl", 16, lPrec, "t", 0)
                    lXFieldIndex = pInFeatureClass.FindField(sName & "_X")
                End If

                lYFieldIndex = pInFeatureClass.FindField(sName & "_Y")
                If lYFieldIndex = -1 Then
                    ET_AddField(pInFeatureClass, sName & "_Y", "dbl", 16, lPrec, "t", 0)
                    lYFieldIndex = pInFeatureClass.FindField(sName & "_Y")
                End If
            ElseIf sOutUnit = "Decimal Degrees" Then
                lXFieldIndex = pInFeatureClass.FindField(sName & "_Lon")
                If lXFieldIndex = -1 Then
                    ET_AddField(pInFeatureClass, sName & "_Lon", "dbl", 16, lPrec, "t", 0)
                    lXFieldIndex = pInFeatureClass.FindField(sName & "_Lon")
                End If

                lYFieldIndex = pInFeatureClass.FindField(sName & "_Lat")
                If lYFieldIndex = -1 Then
                    ET_AddField(pInFeatureClass, sName & "_Lat", "dbl", 16, lPrec, "t", 0)
                    lYFieldIndex = pInFeatureClass.FindField(sName & "_Lat")
                End If
            Else
                ' The string branch rejects an existing non-string field before the cursor is
                ' opened, so no features are changed in that case.
                lXFieldIndex = pInFeatureClass.FindField(sName & "_Lon")
                If lXFieldIndex = -1 Then
                    ET_AddField(pInFeatureClass, sName & "_Lon", "str", 16, 0, "t", 0)
                    lXFieldIndex = pInFeatureClass.FindField(sName & "_Lon")
                Else
                    pTestField = DirectCast(pInFeatureClass.Fields.Field(lXFieldIndex), IField)
                    If pTestField.Type <> esriFieldType.esriFieldTypeString Then
                        sMessage = ("Field " & sName & "_Lon exists and is not a string field. A string field is required for DMS calculations")
                        Return False
                    End If
                End If

                lYFieldIndex = pInFeatureClass.FindField(sName & "_Lat")
                If lYFieldIndex = -1 Then
                    ET_AddField(pInFeatureClass, sName & "_Lat", "str", 16, 0, "t", 0)
                    lYFieldIndex = pInFeatureClass.FindField(sName & "_Lat")
                Else
                    pTestField = DirectCast(pInFeatureClass.Fields.Field(lYFieldIndex), IField)
                    If pTestField.Type <> esriFieldType.esriFieldTypeString Then
                        sMessage = ("Field " & sName & "_Lat exists and is not a string field. A string field is required for DMS calculations")
                        Return False
                    End If
                End If
            End If

            pFCursor = pInFeatureClass.Update(Nothing, False)
            pFeature = pFCursor.NextFeature

            Do Until pFeature Is Nothing
                pPolygon = DirectCast(pFeature.Shape, IPolygon)

                ' Empty polygons are skipped without an update, so their fields keep any earlier
                ' values.
                If Not pPolygon.IsEmpty Then
                    If bLabel Then
                        ' ET_GetLabelPoint takes the IPolygon4 view of the same polygon. The
                        ' centroid path instead uses the IArea view.
                        pPolygon4 = DirectCast(pPolygon, IPolygon4)
                        pPoint = ET_GetLabelPoint(pPolygon4)
                    Else
                        pArea = DirectCast(pPolygon, IArea)
                        pPoint = pArea.Centroid
                    End If

                    ' A Nothing point leaves the feature unsaved. This guard matters mainly on the
                    ' label path, whose result comes from the helper.
                    If pPoint IsNot Nothing Then
                        If Not bSpatialRef Then
                            ' The point is tagged with the dataset's reference before Project, so
                            ' the conversion starts from the correct system.
                            pPoint.SpatialReference = pInSRef
                            pPoint.Project(pOutSRef)
                        End If

                        If sOutUnit = "Dataset Units" Or sOutUnit = "Decimal Degrees" Then
                            pFeature.Value(lXFieldIndex) = pPoint.X
                            pFeature.Value(lYFieldIndex) = pPoint.Y
                        Else
                            dX = pPoint.X
                            dY = pPoint.Y

                            ' Longitude text is built from X and latitude text from Y, with the
                            ' flag set just before each call to ET_GetLatLon.
                            bIsLon = False
                            sLon = ET_GetLatLon(dX, bIsLon, bShowDirection, lPrec)

                            bIsLon = True
                            sLat = ET_GetLatLon(dY, bIsLon, bShowDirection, lPrec)

                            pFeature.Value(lXFieldIndex) = sLon
                            pFeature.Value(lYFieldIndex) = sLat
                        End If

                        ' Only features that produced a point are written back through the cursor.
                        pFCursor.UpdateFeature(pFeature)
                    End If
                End If

                pFeature = pFCursor.NextFeature()
                i = i + 1
            Loop
            Return True
        Catch ex As Exception
            sMessage = Err.Description
            Return False
        Finally
            ' ET_ReleaseObject runs on every exit path. On the early returns the cursor has not
            ' been created yet, so it receives Nothing.
            ET_ReleaseObject(CObj(pFCursor))
        End Try
    End Function

#End Region

End Module
