Imports ESRI.ArcGIS.ADF
Imports ESRI.ArcGIS.Geodatabase
Imports ESRI.ArcGIS.esriSystem
Imports ESRI.ArcGIS.Geoprocessing

''' <summary>
''' The module holds no fields, so calls share no state. The function is Friend, so it can only be
''' called from inside this assembly.
''' </summary>
Module LORBEVANUtils


    ''' <summary>
    ''' Builds the toolbox entry for one tool index and returns it as an IGPFunctionName. Each call
    ''' creates new objects, and nothing is cached between calls. pIndex is only read and never
    ''' assigned, so even though it is ByRef the caller's variable is left unchanged. An index with
    ''' no Case returns an entry with only Factory set. This covers the gaps such as 18, 25 and 34,
    ''' any negative value, and anything above 156. Nothing is returned only when an exception is
    ''' raised.
    ''' </summary>
    Friend Function CreateFunctionNames(ByRef pIndex As Integer) As IGPFunctionName
        ' Everything from creating the factory to attaching it sits inside this Try. An exception
        ' from either constructor, the cast, any property setter or the factory assignment skips
        ' the rest of the function and lands in the bare Catch. There the exception object is
        ' neither inspected nor rethrown, so the caller learns only that the result is Nothing.
        Try
            ' A new LORBEVANFactory12 is created on every call, so entries from separate calls never
            ' share a factory instance.
            Dim pFactory As IGPFunctionFactory = New LORBEVANFactory12
            ' A new name object is created per call, so the caller owns the returned entry, and
            ' changing it does not affect entries from other calls.
            Dim pFunctionName As IGPFunctionName = New GPFunctionNameClass

            ' DirectCast does not create a second object. pGpName and pFunctionName refer to the
            ' same COM object, so every property set through pGpName below shows up on the
            ' pFunctionName that is returned. If the object did not support IGPName the cast would
            ' throw, and the Catch would return Nothing.
            Dim pGpName As IGPName = DirectCast(pFunctionName, IGPName)

            ' There is no Case Else. An unlisted index skips every With block, leaving Category,
            ' DisplayName, Description and Name unset. The listed indices are not contiguous. Each
            ' number is tied to exactly one tool, so renumbering a Case changes which tool that
            ' index produces.
            Select Case pIndex
                ' Index 0 is the lowest index handled. Negative values match no Case.
                Case 0 'implements LORBEVANCleanPolygon
                    ' With evaluates pGpName once and sends each leading-dot property to that
                    ' object. Every Case opens its own With block and closes it before the next
                    ' Case, so no block spans two indices. The Case values are distinct constants,
                    ' so the order of the cases has no effect on which one matches.
                    With pGpName
                        ' The Category text is repeated literally in every case. Tools in the same
                        ' group use the identical string; "Polygon" is also used for cases 8, 46,
                        ' 47 and others. A new tool for an existing group must copy the spelling
                        ' exactly, e.g. "Spatial Relations and Allocation".
                        .Category = "Polygon"
                        ' DisplayName is the text shown for the tool, while Name below is the
                        ' internal name. They are set independently and do not have to match.
                        .DisplayName = "Clean Polygons"
                        ' Traced for pIndex = 0: Category, DisplayName, Description and Name are
                        ' filled from these four literals, and Select Case then exits. The factory
                        ' is attached after End Select, and the same object is returned through
                        ' its IGPFunctionName view.
                        .Description = "Ensures topological correctness of a polygon feature data set"
                        ' Every Name in this function starts with "LORBEVAN", and no two cases set
                        ' the same Name. A new tool needs a Name not already used here so that
                        ' each index yields a distinct entry.
                        .Name = "LORBEVANCleanPolygon"
                    End With
                ' Case 1 is the polyline counterpart of case 0. The Description wording is the
                ' same apart from the geometry word, while Category and Name differ, so the two
                ' are separate catalogue entries.
                Case 1 '' implements LORBEVANCleanPolyline
                    With pGpName
                        .Category = "Polyline"
                        .DisplayName = "Clean Polylines"
                        .Description = "Ensures topological correctness of a polyline feature data set"
                        .Name = "LORBEVANCleanPolyline"
                    End With
                ' Calculate Values is the first "Fields" entry. The same literal is repeated for
                ' cases 30, 31, 32, 37, 38, 42, 43, 44, 50, 124, 125, 131 and 145, fourteen
                ' entries in all, and every one must keep the identical spelling to stay in one
                ' group.
                Case 2 '' implements LORBEVANCalculate
                    With pGpName
                        .Category = "Fields"
                        .DisplayName = "Calculate Values"
                        .Description = "Calculate Shapes Characteristics"
                        .Name = "LORBEVANCalculate"
                    End With
                ' "Convert" is shared by sixteen indices: 3, 14, 15, 16, 17, 24, 27, 48, 60, 70,
                ' 86, 87, 100, 111, 115 and 116.
                Case 3 '' implements LORBEVANPointToPolyline
                    With pGpName
                        .Category = "Convert"
                        .DisplayName = "Points To Polylines"
                        ' Two vbCrLf in a row leave a blank line between the summary and the
                        ' requirement about the numeric field. Cases 8, 10, 15, 16 and 17 use the
                        ' same layout.
                        .Description = "Converts a point dataset to a polyline shapefile" & vbCrLf & vbCrLf & _
                                       "The point dataset needs to have at least one numeric field that identifies the points to be used for creation of each polyline"
                        ' The DisplayName here uses plurals ("Points To Polylines") while the Name
                        ' is singular. Editing one does not change the other.
                        .Name = "LORBEVANPointToPolyline"
                    End With
                ' Cases 4, 5 and 6 form the polyline smoothing set under "Polyline". Their
                ' Descriptions are identical except for the algorithm word at the end, and each
                ' Name ends with the algorithm.
                Case 4 '' implements LORBEVANSmoothBezier
                    With pGpName
                        .Category = "Polyline"
                        .DisplayName = "Smooth Bezier"
                        ' ChrW(160) is the non-breaking space U+00A0. Together with the ordinary
                        ' space that follows it, the description contains one of each rather than
                        ' two plain spaces. Any exact comparison against this text must include
                        ' that character. Cases 5, 6, 12, 13, 78, 130, 146, 147 and 148 build
                        ' their descriptions the same way.
                        .Description = "Smoothes" & ChrW(160) & " the features of a polyline layer using Bezier algorithm"
                        .Name = "LORBEVANSmoothBezier"
                    End With
                ' Compared with case 4, only the DisplayName suffix, the algorithm word and the
                ' Name suffix change. The Category and the ChrW(160) layout stay the same.
                Case 5 '' implements LORBEVANSmoothBSpline
                    With pGpName
                        .Category = "Polyline"
                        .DisplayName = "Smooth B-Spline"
                        .Description = "Smoothes" & ChrW(160) & " the features of a polyline layer using B-Spline algorithm"
                        .Name = "LORBEVANSmoothBSpline"
                    End With
                ' T-Spline completes the polyline smoothing trio at consecutive indices 4 to 6.
                ' Its polygon counterpart is case 147, which uses "Polygon" and a Name ending in
                ' "TS" instead of spelling out the algorithm.
                Case 6 '' implements LORBEVANSmoothTSpline
                    With pGpName
                        .Category = "Polyline"
                        .DisplayName = "Smooth T-Spline"
                        .Description = "Smoothes" & ChrW(160) & " the features of a polyline layer using T-Spline algorithm"
                        .Name = "LORBEVANSmoothTSpline"
                    End With
                ' Case 56 opens its Description with the same clause about analysing the nodes of
                ' a polyline layer. It is still a separate entry with its own Name,
                ' LORBEVANRenode, and the shared wording does not link the two.
                Case 7 '' implements LORBEVANExportNodes
                    With pGpName
                        .Category = "Polyline"
                        .DisplayName = "Export Nodes"
                        ' A single vbCrLf only starts a new line, with no blank line between the
                        ' two sentences. Case 14 does the same.
                        .Description = "Analyzes the nodes of a polyline layer and exports them as a point shapefile." & vbCrLf & _
                                       "The resulting points are classified according to the node type"
                        .Name = "LORBEVANExportNodes"
                    End With
                ' Build Polygons is listed under "Polygon", while case 70, which also makes
                ' polygons from polylines, is listed under "Convert". Category is a literal chosen
                ' per case and is not derived from the input or output geometry.
                Case 8 '' implements LORBEVANBuildPolygons
                    With pGpName
                        .Category = "Polygon"
                        .DisplayName = "Build Polygons"
                        ' The second paragraph names the Clean Polylines entry, which is index 1.
                        ' This is display text only; nothing here links the two entries.
                        .Description = "Builds polygon shapefile from a polyline dataset" & vbCrLf & vbCrLf & _
                                       "The Clean Polylines option is recommended for datasets that have not been cleaned beforehand"

                        .Name = "LORBEVANBuildPolygons"
                    End With
                ' Clean Dangles, Clean Pseudo Nodes (10) and Clean Polylines (1) all use
                ' "Polyline". Each has its own Name, so code that selects an entry must use the
                ' Name and not the shared "Clean" wording in the DisplayName.
                Case 9 '' implements LORBEVANCleanDangle
                    With pGpName
                        .Category = "Polyline"
                        .DisplayName = "Clean Dangles"
                        .Description = "Cleans the dangling nodes from a polyline dataset using user specified dangling tolerance"
                        .Name = "LORBEVANCleanDangle"
                    End With
                ' The DisplayName speaks of pseudo nodes while the Description describes a
                ' dissolve. The two strings are set independently and neither is checked against
                ' the other.
                Case 10 '' implements LORBEVANCleanPseudo
                    With pGpName
                        .Category = "Polyline"
                        .DisplayName = "Clean Pseudo Nodes"
                        .Description = "Dissolves (unsplits) a polyline layer using user specified dissolve field." & vbCrLf & vbCrLf & _
                                        "Preserves the topology of the polyline dataset."
                        .Name = "LORBEVANCleanPseudo"
                    End With
                ' The Name "LORBEVANGeneralize" has no geometry suffix, and it is a leading
                ' substring of "LORBEVANGeneralizePolygons" (77). A prefix test on this Name would
                ' also match index 77, so Names must be compared whole.
                Case 11 '' implements LORBEVANGeneralize
                    With pGpName
                        .Category = "Polyline"
                        .DisplayName = "Generalize Polylines"
                        ' "Generalize Polylines" (11) and "Generalize Polygons" (77) have separate
                        ' Names and categories, even though their descriptions differ only in the
                        ' geometry type.
                        .Description = "Generalizes ( reduces the number of vertices required to represent a polyline ) the features of a polyline dataset using the Douglas-Poiker algorithm"
                        .Name = "LORBEVANGeneralize"
                    End With
                ' "LORBEVANDensify" is a leading substring of "LORBEVANDensifyPolygons" (146). As
                ' with 11 and 77, only a whole-string comparison tells the two entries apart.
                Case 12 '' implements LORBEVANDensify
                    With pGpName
                        .Category = "Polyline"
                        .DisplayName = "Densify"
                        .Description = "Densifies ( adds vertices to" & ChrW(160) & " polyline at a user-specified tolerance ) the features of a polyline dataset."
                        .Name = "LORBEVANDensify"
                    End With
                ' Erase works on one feature layer, and its batch form is case 51 with its own
                ' Name. Both sit in "Overlay" together with Clip (132) and Batch Clip (52), so the
                ' single and batch forms have unrelated index numbers.
                Case 13 '' implements LORBEVANErase
                    With pGpName
                        .Category = "Overlay"
                        .DisplayName = "Erase"
                        .Description = "Erases a feature layer" & ChrW(160) & " with the features of a polygon layer."
                        .Name = "LORBEVANErase"
                    End With

                ' Case 95 registers a separate Name, "LORBEVANPolygonToPolylineAdvanced", under the
                ' "Polygon" category rather than "Convert".
                Case 14 ''implements LORBEVANPolygonToPolyline
                    ' "LORBEVANPolygonToPolyline" is a leading substring of
                    ' "LORBEVANPolygonToPolylineAdvanced". A prefix match for this entry would
                    ' also hit index 95.
                    With pGpName
                        .Category = "Convert"
                        .DisplayName = "Polygon To Polyline"
                        .Description = "Converts a polygon data set to a polyline shapefile" & vbCrLf & _
                                       "Preserves the attributes."
                        .Name = "LORBEVANPolygonToPolyline"
                    End With
                ' Cases 15 and 16 list three output options inside the Description text. The
                ' options are not separate entries and carry no data on the entry, so each index
                ' still yields exactly one entry.
                Case 15 '' implements LORBEVANPolylineToPoints
                    With pGpName
                        .Category = "Convert"
                        .DisplayName = "Polyline To Points"
                        .Description = "Converts a polyline data set to a point shapefile" & vbCrLf & vbCrLf & _
                                       "Three options available - Vertices, Nodes, Middle Points"
                        .Name = "LORBEVANPolylineToPoints"
                    End With
                ' The options named here for polygons differ from those for polylines in case 15.
                ' That difference exists only in the Description strings.
                Case 16 '' implements LORBEVANPolygonToPoints
                    With pGpName
                        .Category = "Convert"
                        .DisplayName = "Polygon To Points"
                        .Description = "Converts a polygon data set to a point shapefile" & vbCrLf & vbCrLf & _
                                       "Three options available - Vertices, Center Points, Label Points"
                        .Name = "LORBEVANPolygonToPoints"
                    End With
                ' Points To Polygons repeats case 3's requirement sentence with "polygon" in place
                ' of "polyline". It also uses the same blank-line layout with two vbCrLf.
                Case 17 '' implements LORBEVANPointsToPolygons
                    With pGpName
                        .Category = "Convert"
                        .DisplayName = "Points To Polygons"
                        .Description = "Converts a point dataset to a polygon shapefile" & vbCrLf & vbCrLf & _
                                       "The point dataset needs to have at least one numeric field that identifies the points to be used for creation of each polygon"
                        .Name = "LORBEVANPointsToPolygons"
                    End With
                ' Index 18 has no Case, so it falls through and returns an entry with only the
                ' factory set.
                Case 19 ''implements LORBEVANBuildThiessen:
                    ' "Spatial Relations and Allocation" is used by fifteen indices: 19, 20, 41,
                    ' 69, 102, 108, 109, 110, 114, 126, 139, 140, 141, 149 and 156. A misspelling
                    ' in any one of them would put that tool in a group of its own.
                    With pGpName
                        .Category = "Spatial Relations and Allocation"
                        .DisplayName = "Build Thiessen Polygons"
                        .Description = "Builds Thiessen Polygons from a feature layer"
                        .Name = "LORBEVANBuildThiessen"
                    End With
                ' Spatial Join is a separate entry from the attribute transfer tools at 40 and
                ' 156. Those use other Names, and index 40 is filed under "Overlay" rather than
                ' this category.
                Case 20 '' implements LORBEVANSpatialJoin:
                    With pGpName
                        .Category = "Spatial Relations and Allocation"
                        .DisplayName = "Spatial Join"
                        .Description = "Joins the attributes of feature classes based on the spatial relationships of the features"
                        .Name = "LORBEVANSpatialJoin"
                    End With
                ' Split By Location and Split By Attributes (22) share the "Overlay" category and
                ' the "LORBEVANSplitBy" Name stem. Neither Name is a prefix of the other.
                Case 21 '' implements LORBEVANSplitByLocation:
                    With pGpName
                        .Category = "Overlay"
                        .DisplayName = "Split By Location"
                        .Description = "Clips the features of the input dataset with the polygons of the split layer. Creates a new dataset for each polygon from the clip dataset"
                        .Name = "LORBEVANSplitByLocation"
                    End With
                Case 22 '' implements LORBEVANSplitByAttributes:
                    With pGpName
                        .Category = "Overlay"
                        .DisplayName = "Split By Attributes"
                        .Description = "Splits a dataset into separate datasets based on the attribute values in the selected field"
                        .Name = "LORBEVANSplitByAttributes"
                    End With
                ' Cogo Inverse is the first "Miscellaneous" entry. That group also holds 73, 74,
                ' 75, 76, 97, 98, 99, 101, 107, 123, 143 and 153, thirteen entries in all.
                Case 23 '' implements LORBEVANCogoInverse:
                    With pGpName
                        .Category = "Miscellaneous"
                        .DisplayName = "Cogo Inverse"
                        .Description = "Converts a polyline or a polygon data set to a shapefile containing only single segmented polylines. For each segment the COGO attributes are calculated and added to the resulting attribute table."
                        .Name = "LORBEVANCogoInverse"
                    End With
                ' Case 24 converts to Z/M points and case 27 converts back, under separate Names
                ' in the same "Convert" category.
                Case 24 '' implements LORBEVANPointToPointZM:
                    ' For pIndex = 24 the entry comes back with Category "Convert" and Name
                    ' "LORBEVANPointToPointZM". For pIndex = 25 the same call returns an entry
                    ' whose four text properties are never assigned, but its Factory is still set.
                    With pGpName
                        .Category = "Convert"
                        .DisplayName = "Point To PointZM"
                        .Description = "Converts a point data set to a pointZ or pointM shapefile."
                        .Name = "LORBEVANPointToPointZM"
                    End With


                ' Indices 25 and 26 have no Case and return factory-only entries.
                Case 27 '' implements LORBEVANPointZMToPoint:
                    ' The reverse of case 24 sits three indices later. The index numbers carry no
                    ' pairing by themselves; only the Names and texts show that the two belong
                    ' together.
                    With pGpName
                        .Category = "Convert"
                        .DisplayName = "PointZM To Point"
                        .Description = "Converts a pointZ or pointM data set to a point shapefile. The Z(M) values are recorded in a field of the point attribute table."
                        .Name = "LORBEVANPointZMToPoint"
                    End With

                ' Indices 28 and 29 have no Case and return factory-only entries.
                Case 30 '' implements LORBEVANRenameFields:
                    ' Rename Fields (30) and Redefine Fields (131) are separate "Fields" entries.
                    ' Case 131's Description also covers changing names, but its Name is
                    ' different.
                    With pGpName
                        .Category = "Fields"
                        .DisplayName = "Rename Fields"
                        .Description = "Renames multiple fields of the attribute table"
                        .Name = "LORBEVANRenameFields"
                    End With
                ' Indices 31 and 32 both add an index to a shapefile, one for attributes and one
                ' spatial. Their Names differ only in the word before "Index".
                Case 31 '' implements LORBEVANAttributeIndex:
                    With pGpName
                        .Category = "Fields"
                        .DisplayName = "Add Attribute Index"
                        .Description = "Adds an attribute index to an existing shapefile"
                        .Name = "LORBEVANAttributeIndex"
                    End With
                Case 32 '' implements LORBEVANSpatialIndex:
                    With pGpName
                        .Category = "Fields"
                        .DisplayName = "Add Spatial Index"
                        .Description = "Creates a new spatial index for a shapefile"
                        .Name = "LORBEVANSpatialIndex"
                    End With
                ' Select And Export is the first "Basic" entry. That group has seven members: 33,
                ' 49, 105, 128, 129, 130 and 154.
                Case 33 ' implements LORBEVANSelectAndExport:
                    With pGpName
                        .Category = "Basic"
                        .DisplayName = "Select And Export"
                        .Description = "Extracts features from an input feature class or input feature layer and stores them in a new output shapefile." & _
                                        "The output shapefile may be created with a subset of features based on an SQL expression"
                        .Name = "LORBEVANSelectAndExport"
                    End With
                ' Index 34 has no Case and returns a factory-only entry.
                Case 35 '' implements LORBEVANPointAngleAndPosition:
                    ' Point Angle and Position and Perpendiculars from Points To Polylines (90)
                    ' describe overlapping measurements: angle, position and stationing, and
                    ' distance. They stay separate entries under "Point" with their own Names.
                    With pGpName
                        .Category = "Point"
                        .DisplayName = "Point Angle and Position"
                        .Description = "Identifies the closest polyline from the reference dataset to each point and calculates: the angle of the closest polyline segment, the position & stationing of the point along the polyline and the distance to the polyline"
                        .Name = "LORBEVANPointAngleAndPosition"
                    End With
                ' Index 36 has no Case and returns a factory-only entry.
                Case 37 ' implements LORBEVANCalculateArea
                    ' "LORBEVANCalculate" (2) is a leading substring of both
                    ' "LORBEVANCalculateArea" and "LORBEVANCalculateLength" (38). Name lookups
                    ' should therefore compare whole strings.
                    With pGpName
                        .Category = "Fields"
                        .DisplayName = "Calculate Area"
                        .Description = "Calculate the area of the polygons in a polygon dataset."
                        .Name = "LORBEVANCalculateArea"
                    End With
                Case 38 ' implements LORBEVANCalculateLength
                    With pGpName
                        .Category = "Fields"
                        .DisplayName = "Calculate Length"
                        .Description = "Calculate the length of the polylines or the perimeter of polygons."
                        .Name = "LORBEVANCalculateLength"
                    End With
                ' "LORBEVANMerge" is a leading substring of "LORBEVANMergeMulti" (53), so compare
                ' whole Names. Advanced Merge at 54 uses a different stem and the "Polygon"
                ' category.
                Case 39 '' implements LORBEVANMerge
                    With pGpName
                        .Category = "Overlay"
                        .DisplayName = "Merge"
                        .Description = "Merges two feature datasets from the same type together. Preserves Z/M dimension."
                        .Name = "LORBEVANMerge"
                    End With
                ' Transfer Attributes is listed under "Overlay", while the similarly named
                ' Transfer Polyline Attributes at 156 is under "Spatial Relations and Allocation".
                ' Nothing ties the two together apart from their wording.
                Case 40 ''implements LORBEVANTransferAttributes
                    With pGpName
                        .Category = "Overlay"
                        .DisplayName = "Transfer Attributes"
                        ' The three methods are listed inline in one string, using " * " markers
                        ' and runs of spaces. There are no line breaks in the description.
                        .Description = "Transfers attributes from one polygon layer(source) to another(target)based on their spatial location. Three method for transfering available : * Count (sum proportion) - census data etc.   * Value (weighted average)- rainfall etc.   * Type (majority) - soil type etc."
                        .Name = "LORBEVANTransferAttributes"
                    End With
                ' Spider Diagram (41) and Spider Diagram Attribute Link (102) share a category and
                ' the "LORBEVANSpider" Name stem. Neither Name is a prefix of the other.
                Case 41 '' implements LORBEVANSpiderDiagram
                    With pGpName
                        .Category = "Spatial Relations and Allocation"
                        .DisplayName = "Spider Diagram"
                        .Description = "Creates a Spider Diagram between the points of a Center Points layer and the features in the destination layer (points, polygons, or polylines)."
                        .Name = "LORBEVANSpiderDiagram"
                    End With
                ' Cases 42, 43 and 44 form a coordinates trio, one per geometry type, at
                ' consecutive indices. Each Description ends with the same sentence about the
                ' three unit options.
                Case 42 '' implements LORBEVANPointCoordinates
                    With pGpName
                        .Category = "Fields"
                        .DisplayName = "Point Coordinates"
                        .Description = "Calculates the coordinates of the points from a point dataset in the units of the spatial reference of the dataset, Decimal Degrees or Degrees Minutes Seconds."
                        .Name = "LORBEVANPointCoordinates"
                    End With
                Case 43 '' implements LORBEVANPolygonCoordinates
                    With pGpName
                        .Category = "Fields"
                        .DisplayName = "Polygon Coordinates"
                        .Description = "Calculates the coordinates of the centroid or the label points of the polygons from a polygon dataset in the units of the spatial reference of the dataset, Decimal Degrees or Degrees Minutes Seconds."
                        .Name = "LORBEVANPolygonCoordinates"
                    End With
                Case 44 '' implements LORBEVANPolylineCoordinates
                    With pGpName
                        .Category = "Fields"
                        .DisplayName = "Polyline Coordinates"
                        .Description = "Calculates the coordinates of points at user specified position along the polylines of a polyline dataset in the units of the spatial reference of the dataset, Decimal Degrees or Degrees Minutes Seconds."
                        .Name = "LORBEVANPolylineCoordinates"
                    End With
                ' "LORBEVANSplitPolylines" (94) is a leading substring of this Name. A prefix test
                ' for index 94 would also match this entry.
                Case 45 '' implements LORBEVANSplitPolylinesWithFeatureClass
                    With pGpName
                        .Category = "Polyline"
                        .DisplayName = "Split Polylines with Feature Class"
                        .Description = "Splits a polyline dataset with the features from another datset (Point, Polyline or Polygon). If the split dataset is a Point dataset, a search tolerance is required"
                        .Name = "LORBEVANSplitPolylinesWithFeatureClass"
                    End With
                ' Clean Gaps, Eliminate (47) and Fill Polygon Holes (104) are all in "Polygon".
                ' They are independent entries, and nothing orders or groups them beyond the
                ' shared Category literal.
                Case 46 '' implements LORBEVANCleanGaps
                    With pGpName
                        .Category = "Polygon"
                        .DisplayName = "Clean Gaps"
                        .Description = "Finds the gaps between polygons and holes within polygons and fills them with new polygons."
                        .Name = "LORBEVANCleanGaps"
                    End With
                Case 47 '' implements LORBEVANEliminate
                    With pGpName
                        .Category = "Polygon"
                        .DisplayName = "Eliminate"
                        .Description = "Eliminates unwanted polygons (slivers) by merging them into the neighboring polygons or deleting them"
                        .Name = "LORBEVANEliminate"
                    End With
                ' This is the shortest Description in the function; it repeats the DisplayName
                ' with lower-case words.
                Case 48 '' implements LORBEVANExportToShapefile
                    With pGpName
                        .Category = "Convert"
                        .DisplayName = "Export To Shapefile"
                        .Description = "Export to shapefile"
                        .Name = "LORBEVANExportToShapefile"
                    End With
                ' Sort Shapes is in "Basic". Order Fields (50), which its text says exports fields
                ' in a chosen order, is in "Fields", so tools with similar wording can land in
                ' different groups.
                Case 49 '' implements LORBEVANSortShapes
                    With pGpName
                        .Category = "Basic"
                        .DisplayName = "Sort Shapes"
                        .Description = "Sorts the features of a feature class according to user specified fields and order methods."
                        .Name = "LORBEVANSortShapes"
                    End With
                Case 50 '' implements LORBEVANOrderFields
                    With pGpName
                        .Category = "Fields"
                        .DisplayName = "Order Fields"
                        .Description = "Exports a feature class  to a new feature class. The user selects the fields to be exported and the order in which they will appear in the attribute table."
                        .Name = "LORBEVANOrderFields"
                    End With
                ' Batch Erase and Batch Clip (52) are the batch forms of Erase (13) and Clip
                ' (132). All four share "Overlay", but the single and batch forms are far apart in
                ' index.
                Case 51 '' implements LORBEVANBatchErase
                    With pGpName
                        .Category = "Overlay"
                        .DisplayName = "Batch Erase"
                        .Description = "Erases a batch of feature classes with the features of a polygon feature class."
                        .Name = "LORBEVANBatchErase"
                    End With
                Case 52 '' implements LORBEVANBatchClip
                    With pGpName
                        .Category = "Overlay"
                        .DisplayName = "Batch Clip"
                        .Description = "Clips a batch of feature classes with the features of a polygon feature class."
                        .Name = "LORBEVANBatchClip"
                    End With
                Case 53 '' implements LORBEVANMergeMulti
                    ' Index 53 ("LORBEVANMergeMulti") is a separate entry from index 39
                    ' ("LORBEVANMerge"), with a different Name and the same "Overlay" category.
                    With pGpName
                        .Category = "Overlay"
                        .DisplayName = "Merge Multi"
                        .Description = "Merges feature layers from the same type together.. Preserves Z/M dimension."
                        .Name = "LORBEVANMergeMulti"
                    End With
                Case 54 '' implements LORBEVANAdvancedMerge
                    With pGpName
                        .Category = "Polygon"
                        .DisplayName = "Advanced Merge"
                        .Description = "Merges two polygon data sets using user defined priority for the polygons of the layer to be merged. The result does not contain overlaps"
                        .Name = "LORBEVANAdvancedMerge"
                    End With
                ' The "Point" category has eleven entries: 35, 55, 57, 58, 72, 82, 88, 90, 103,
                ' 117 and 135.
                Case 55 '' implements LORBEVANPointIntersection
                    With pGpName
                        .Category = "Point"
                        .DisplayName = "Point Intersection"
                        .Description = "Creates a point feature class with the intersection points of two polyline layers or a polyline layer and the boundaries of the polygons from a polygon layer."
                        .Name = "LORBEVANPointIntersection"
                    End With
                ' The DisplayName "Renode Polylines" and the Name "LORBEVANRenode" differ. Lookups
                ' by Name must use the shorter form exactly.
                Case 56 '' implements LORBEVANRenode
                    With pGpName
                        .Category = "Polyline"
                        .DisplayName = "Renode Polylines"
                        .Description = "Analyzes the nodes of a polyline layer and exports them as a point feature class. Creates links between the nodes and corresponding polylines."
                        .Name = "LORBEVANRenode"
                    End With
                ' Station Points (57) and Create Station Lines (97) share the word Station but sit
                ' in different categories, "Point" and "Miscellaneous".
                Case 57 '' implements LORBEVANStationPoints
                    With pGpName
                        .Category = "Point"
                        .DisplayName = "Station Points"
                        .Description = "Creates equally spaced points based on the source polyline layer and the user specified distance between the points."
                        .Name = "LORBEVANStationPoints"
                    End With
                ' Snap entries exist for points, polylines and polygons at 58, 59 and 134. Each is
                ' filed under the category of the geometry being snapped.
                Case 58 '' implements LORBEVANSnapPoints
                    With pGpName
                        .Category = "Point"
                        .DisplayName = "Snap Points"
                        .Description = "Snaps the features of a point feature class to another feature class (Point, Polyline or Polygon)."
                        .Name = "LORBEVANSnapPoints"
                    End With
                Case 59 '' implements LORBEVANSnapPolylines
                    With pGpName
                        .Category = "Polyline"
                        .DisplayName = "Snap Polylines"
                        .Description = "Snaps the features of a polyline feature class  to the features of another dataset (Point, Polyline or Polygon)"
                        .Name = "LORBEVANSnapPolylines"
                    End With
                ' Batch Drop ZM (60) and Shape ZM To Shape (100) are the batch and single forms of
                ' the same conversion. Both use "Convert" with unrelated Names.
                Case 60 '' implements LORBEVANBatchDropZM
                    With pGpName
                        .Category = "Convert"
                        .DisplayName = "Batch Drop ZM"
                        .Description = "Converts a set of Z (M) data sets to a plain (no Z or M) feature classes"
                        .Name = "LORBEVANBatchDropZM"
                    End With
                ' Get Z Characteristics is registered under the abbreviated Name
                ' "LORBEVANGetZChars". Only this exact spelling identifies the entry.
                Case 61 '' implements   LORBEVANGetZChars
                    With pGpName
                        .Category = "Polyline"
                        .DisplayName = "Get Z Characteristics"
                        .Description = "Calculates several characteristics of PolylineZs. The results are stored in fields in the polyline attribute table. The linear and angular precision is the number of digits after the decimal point to be used. Note that this values are used only if the fields do not exist in the input dataset."
                        .Name = "LORBEVANGetZChars"
                    End With
                ' "Sampling" has eleven entries: 62 to 65, 92, 93 and 118 to 122. Cases 62 to 65
                ' give an Origin form and an Extents form for both point grids and vector grids.
                Case 62 '' implements LORBEVANPointGridOrigin
                    With pGpName
                        .Category = "Sampling"
                        .DisplayName = "Point Grid Origin"
                        .Description = "Creates a grid of points using origin point, number of columns and rows and distance between the points."
                        .Name = "LORBEVANPointGridOrigin"
                    End With
                Case 63 '' implements LORBEVANPointGridExtents
                    With pGpName
                        .Category = "Sampling"
                        .DisplayName = "Point Grid Extents"
                        .Description = "Creates a grid of points using grid extents and distance between the points."
                        .Name = "LORBEVANPointGridExtents"
                    End With
                ' Here Extents comes before Origin, the reverse of the order at 62 and 63. The
                ' index of one form cannot be worked out from its neighbour.
                Case 64 '' implements LORBEVANVectorGridExtents
                    With pGpName
                        .Category = "Sampling"
                        .DisplayName = "Vector Grid Extents"
                        .Description = "Creates a polygon or polyline grid using grid extents X and Y cell size."
                        .Name = "LORBEVANVectorGridExtents"
                    End With
                Case 65 '' implements LORBEVANVectorGridOrigin
                    With pGpName
                        .Category = "Sampling"
                        .DisplayName = "Vector Grid Origin"
                        .Description = "Creates a polygon or polyline grid using origin point, number of columns and rows, X and Y cell size."
                        .Name = "LORBEVANVectorGridOrigin"
                    End With
                ' Remove Duplicates is an "Overlay" entry. Clean Points (135), whose text also
                ' speaks of removing duplicate points, is under "Point".
                Case 66 '' implements LORBEVANRemoveDuplicates
                    With pGpName
                        .Category = "Overlay"
                        .DisplayName = "Remove Duplicates"
                        ' The first piece ends with two spaces, so the sentences stay separated
                        ' when the strings are joined.
                        .Description = "Removes duplates with exactly the same shape from a Point,Polyline or Polygon dataset.  " & _
                                       "If a reference dataset is selected all the features from the input dataset that have exactly the same shapes with a feature from the reference dataset will be excluded from the output."
                        .Name = "LORBEVANRemoveDuplicates"
                    End With
                ' Indices 67 and 68 have no Case and return factory-only entries.
                Case 69 '' implements LORBEVANConvexHull

                    ' Convex Hull (69) and Create Concave Hull (108) share this category. Features
                    ' To Convex Polygons (74), which builds one convex polygon per feature, is
                    ' under "Miscellaneous".
                    With pGpName
                        .Category = "Spatial Relations and Allocation"
                        .DisplayName = "Convex Hull"
                        .Description = "Builds the Convex Hull of the features of a dataset"
                        .Name = "LORBEVANConvexHull"
                    End With
                ' For pIndex = 70 the returned Category is "Convert" and the Name is
                ' "LORBEVANPolylineToPolygon". For pIndex = 67 or 68 nothing inside the Select
                ' runs, and only the factory is set.
                Case 70 '' implements LORBEVANPolylineToPolygon
                    With pGpName
                        .Category = "Convert"
                        ' The DisplayName is plural ("Polylines To Polygons") but the Name is
                        ' singular. Case 14 registers the reverse conversion under the separate
                        ' Name "LORBEVANPolygonToPolyline".
                        .DisplayName = "Polylines To Polygons"
                        .Description = "Converts closed polylines (and polyline chains) to polygons"
                        .Name = "LORBEVANPolylineToPolygon"
                    End With
                ' Symmetrical Difference and Intersect Polygons (155) both take two polygon inputs
                ' under "Overlay". They are distinct Names with no shared stem.
                Case 71 '' implements LORBEVANSymmetricalDifference:
                    With pGpName
                        .Category = "Overlay"
                        .DisplayName = "Symmetrical Difference"
                        .Description = "Calculates the geometric intersection of the input polygon feature classes. Creates a polygon feature class that contains the polygons of both input datasets that do not overlap."
                        .Name = "LORBEVANSymmetricalDifference"
                    End With
                ' The DisplayName carries a parenthesised alias, but the Name is only
                ' "LORBEVANThinPoints". The alias does not link this entry to the Generalize
                ' entries at 11 and 77.
                Case 72 '' implements LORBEVANThinPoints
                    With pGpName
                        .Category = "Point"
                        .DisplayName = "Thin (Generalize) Points"
                        ' Each continued piece begins with " - ", so the joined description reads
                        ' as a dash-separated list on one line.
                        .Description = "Reduces the number of points in a point dataset based on their spatial location." & _
                                        " - Points that are closer to each other than the tolerance specified will be converted to a single point." & _
                                        " - The values in the field specified will be summarized for each cluster and saved in the point representing this cluster."
                        .Name = "LORBEVANThinPoints"
                    End With
                ' Cases 73 to 76 are a consecutive run of per-feature bounding shapes in
                ' "Miscellaneous". Each has a two-part Description whose second part starts with a
                ' space, so the sentences stay separated.
                Case 73 '' implements LORBEVANFeaturesToEnvelopes
                    With pGpName
                        .Category = "Miscellaneous"
                        .DisplayName = "Features To Envelopes"
                        .Description = "Creates a polygon from the envelope of each feature in the input feature class." & _
                                       " Attributes of the original features are transfered to the envelope polygons."
                        .Name = "LORBEVANFeaturesToEnvelopes"
                    End With
                Case 74 '' implements LORBEVANFeaturesToConvexPolygons
                    With pGpName
                        .Category = "Miscellaneous"
                        .DisplayName = "Features To Convex Polygons"
                        .Description = "Creates a convex polygon from each feature in the input feature class." & _
                                       " Attributes of the original features are transfered to the convex polygons."
                        .Name = "LORBEVANFeaturesToConvexPolygons"
                    End With
                Case 75 '' implements LORBEVANFeaturesToCircles
                    With pGpName
                        .Category = "Miscellaneous"
                        .DisplayName = "Features To Bounding Circles"
                        ' The DisplayName says "Bounding Circles" while the Name says only
                        ' "Circles". The longer wording exists only in the display text.
                        .Description = "Creates a circular bounding polygon from each feature in the input feature class." & _
                                       " Attributes of the original features are transfered to the convex polygons."
                        .Name = "LORBEVANFeaturesToCircles"
                    End With
                Case 76 '' implements LORBEVANFeaturesToRectangles
                    With pGpName
                        .Category = "Miscellaneous"
                        ' As with case 75, the DisplayName adds "Bounding" and the Name does not.
                        ' Names here cannot be produced by removing spaces from the DisplayName.
                        .DisplayName = "Features To Bounding Rectangles"
                        .Description = "Creates a bounding rectangle from each feature in the input feature class. The rectangles are aligned with the longest side of the original geometry." & _
                                       " Attributes of the original features are transfered to the convex polygons."
                        .Name = "LORBEVANFeaturesToRectangles"
                    End With
                Case 77 '' implements LORBEVANGeneralizePolygons
                    With pGpName
                        .Category = "Polygon"
                        .DisplayName = "Generalize Polygons"
                        ' The Description is a separate literal from case 11's and differs in more
                        ' than the geometry word, including "layer" for "dataset" and a final full
                        ' stop. Editing one does not update the other.
                        .Description = "Generalizes ( reduces the number of vertices required to represent a polygon ) the features of a polygon layer using the Douglas-Poiker algorithm."
                        .Name = "LORBEVANGeneralizePolygons"
                    End With
                ' The three polygon smoothing entries sit at 78, 147 and 148 rather than side by
                ' side. The polyline set, by contrast, is consecutive at 4 to 6.
                Case 78 '' implements LORBEVANSmoothPolygons
                    With pGpName
                        .Category = "Polygon"
                        .DisplayName = "Smooth Polygons B-Spline"
                        .Description = "Smoothes" & ChrW(160) & " the features of a polygon layer using B-Spline algorithm"
                        ' The registered Name carries a "BS" suffix, which pairs it with
                        ' "LORBEVANSmoothPolygonsTS" (147) and "LORBEVANSmoothPolygonsBezier" (148). Use
                        ' the Name exactly as set here.
                        .Name = "LORBEVANSmoothPolygonsBS"
                    End With
                ' Aggregate Polygons and Dissolve Polygons (136) both combine polygons, by
                ' distance here and by fields there according to their texts. They have separate
                ' Names in "Polygon".
                Case 79 '' implements LORBEVANAggregatePolygons
                    With pGpName
                        .Category = "Polygon"
                        .DisplayName = "Aggregate Polygons"
                        .Description = "Combines the polygons that are within the user specified distance into new polygons. Can be used also to generalize buildings."
                        .Name = "LORBEVANAggregatePolygons"
                    End With
                Case 80 '' implements LORBEVANPartitionPolygons
                    With pGpName
                        .Category = "Polygon"
                        ' The DisplayName adds "with Polylines", but the Name is only
                        ' "LORBEVANPartitionPolygons".
                        .DisplayName = "Partition Polygons with Polylines"
                        .Description = "Partitions (splits) a polygon dataset with the polylines of a polyline dataset"
                        .Name = "LORBEVANPartitionPolygons"
                    End With
                Case 81 '' implements LORBEVANCreateCenterlines
                    With pGpName
                        .Category = "Polygon"
                        ' The two options described below are plain text inside one string. The
                        ' entry itself has no option properties, so both options share this single
                        ' Name.
                        .DisplayName = "Create Centerlines"
                        ' Each continued piece begins or ends with a space, so the numbered
                        ' options stay separated when the pieces are joined into one string.
                        .Description = "Creates centerlines from polygon features. Two options are available depending on the type of the input dataset: " & _
                                       "1. Inside: The centerlines will be created inside the polygons - suitable for rivers and streets. " & _
                                       "2. Outside: The centerlines will be created in the gaps between polygons - suitable for cadastral data."
                        .Name = "LORBEVANCreateCenterlines"
                    End With
                ' Connect Points (82) is under "Point", while Connect Unstructured Points (139)
                ' and Connect To Closest Point (140) are under "Spatial Relations and Allocation",
                ' despite the similar wording.
                Case 82 '' implements LORBEVANConnectPoints
                    With pGpName
                        .Category = "Point"
                        .DisplayName = "Connect Points"
                        .Description = "Connects with lines each point from a point dataset to every other point from the same dataset that is closer to the point than the user defined cut off distance. Calculates the length and angle of the connector lines. Assigns the IDs of the From and To Points to each line."
                        .Name = "LORBEVANConnectPoints"
                    End With
                ' "Import-Export" has six entries: 83, 84, 85, 150, 151 and 152. Ungenerate (83)
                ' and Generate (152) are the export and import sides of one text format, per their
                ' Descriptions.
                Case 83 '' implements LORBEVANUngenerate
                    With pGpName
                        .Category = "Import-Export"
                        .DisplayName = "Ungenerate"
                        .Description = "Exports a feature class to a standard ArcInfo generate format text file." & _
                                       " The 'Export Attributes' option uses an extended file format - see User Guide for details"
                        .Name = "LORBEVANUngenerate"
                    End With
                ' The export entry here and the import entry at 85 cover the same file family. The
                ' import Name is shorter than its DisplayName, so Names cannot be built from
                ' DisplayNames.
                Case 84 '' implements LORBEVANExportToGoogleEarth
                    With pGpName
                        .Category = "Import-Export"
                        .DisplayName = "Export To Google Earth"
                        .Description = "Exports a feature class to to a Google Earth KML or KMZ file." & _
                                       " Please read the User Guide for a detailed description"
                        .Name = "LORBEVANExportToGoogleEarth"
                    End With
                ' The Description names a fixed output spatial reference. This function only
                ' assigns the four text properties and the factory, so that reference appears
                ' nowhere except in this text.
                Case 85 '' implements LORBEVANImportFromGoogle
                    With pGpName
                        .Category = "Import-Export"
                        .DisplayName = "Import From Google Earth"
                        .Description = "Imports Google Earth (KML or KMZ)data. The attributes (if available in the KML/KMZ files) are imported with the geometries." & _
                                       " The spatial reference of the resulting feature classes will be GCS_WGS_1984 which is the Google Earth native projection"
                        .Name = "LORBEVANImportFromGoogle"
                    End With
                ' Shape To ShapeZ (86) and Shape ZM To Shape (100) are opposite conversions under
                ' "Convert", like 24 and 27 for points.
                Case 86 '' implements LORBEVANShapeToShapeZ
                    With pGpName
                        .Category = "Convert"
                        .DisplayName = "Shape To ShapeZ"
                        .Description = "Converts the features of a data set to 3D features with constant Z value." & _
                                       " The source dataset needs to have at least one numeric field that will be a source for the Z values"
                        .Name = "LORBEVANShapeToShapeZ"
                    End With
                ' Points To Multipoints (87) and Multipoints To Points (111) are reverse
                ' conversions. Here the DisplayName is plural and the Name singular.
                Case 87 '' implements LORBEVANPointToMultipoint
                    With pGpName
                        .Category = "Convert"
                        .DisplayName = "Points To Multipoints"
                        .Description = "Converts a point dataset to a multipoint dataset." & _
                                       " The point layer needs to have at least one numeric field that identifies the points to be used for creation of each Multipoint"
                        .Name = "LORBEVANPointToMultipoint"
                    End With
                Case 88 '' implements LORBEVANDispersePoints
                    With pGpName
                        .Category = "Point"
                        .DisplayName = "Disperse Points"
                        ' The two Description pieces join into one line. The second begins with a
                        ' space, so "Every next point" stays separated from the first sentence.
                        .Description = "Disperses (separates) the coincident points. The first point in a location preserves its coordinates." & _
                                       " Every next point found in the same location is moved randomly within user defined maximum offset distance from its original location"
                        .Name = "LORBEVANDispersePoints"
                    End With
                Case 89 '' implements LORBEVANPolygonCharacteristics
                    With pGpName
                        .Category = "Polygon"
                        ' Polygon Characteristics (89) and Polyline Characteristics (142) are
                        ' filed under their geometry categories, not "Fields". Only case 89's text
                        ' lists the measures it produces.
                        .DisplayName = "Polygon Characteristics"
                        ' The list items are separated by " ; " within a single line, not by line
                        ' breaks.
                        .Description = "Calculates some characteristics of the polygons from a polygon dataset:" & _
                                       " - Length (Longest Axis) ; - Width (max width perpendicular to the longest axis)" & _
                                       " ; - Thicknes Ratio ; - Circularity Ratio"
                        .Name = "LORBEVANPolygonCharacteristics"
                    End With
                Case 90 '' implements LORBEVANPerpendicularsToPolylines
                    With pGpName
                        .Category = "Point"
                        .DisplayName = "Perpendiculars from Points To Polylines"
                        ' The "*" markers keep the list on one line. The text is joined by "& _"
                        ' continuations, not by vbCrLf.
                        .Description = "Draws a perpendicular polyline from each point to the closest polyline from the reference layer and calculates:" & _
                                       " * the angle of the perpendicular; * the position & stationing of the point along the polyline; * the distance to the polyline"
                        .Name = "LORBEVANPerpendicularsToPolylines"
                    End With
                ' Index 91 has no Case and returns a factory-only entry.
                Case 92 '' implements LORBEVANRandomPointsOnPolylines
                    ' Random Points on Polylines (92) and Random Points in Polygons (93) are
                    ' adjacent under "Sampling". Their Names differ in "On" or "In" and in the
                    ' geometry word.
                    With pGpName
                        .Category = "Sampling"
                        .DisplayName = "Random Points on Polylines"
                        .Description = "Generates random points located on the polylines of the input polyline dataset." & _
                                       " The number of points per polyline can be constant or different for each polyline - based on the values in a numeric field of the input polyline feature class."
                        .Name = "LORBEVANRandomPointsOnPolylines"
                    End With
                Case 93 '' implements LORBEVANRandomPointsInPolygons
                    With pGpName
                        .Category = "Sampling"
                        .DisplayName = "Random Points in Polygons"
                        .Description = "Generates random points located in the polygons of the input polygon dataset." & _
                                       " The number of points per polygon can be constant or different for each polygon - based on the values in a numeric field of the input polyline feature class."
                        .Name = "LORBEVANRandomPointsInPolygons"
                    End With
                ' The four split modes are named only in the Description. The mode is not part of
                ' the entry, so every mode shares this one Name.
                Case 94 '' implements LORBEVANSplitPolylines
                    With pGpName
                        .Category = "Polyline"
                        .DisplayName = "Split Polylines"
                        .Description = "Splits the polylines from a polyline dataset using user specified split option - in all vertices, number of vertices per polyline, in equal number of segments, specified segment length."
                        .Name = "LORBEVANSplitPolylines"
                    End With
                Case 95 '' implements LORBEVANPolygonToPolylineAdvanced
                    With pGpName
                        .Category = "Polygon"
                        .DisplayName = "Polygon To Polyline Advanced"
                        ' Each piece after the first begins with a space, so the four sentences
                        ' join into one line with a space between each.
                        .Description = "Converts the polygon boundaries to polylines." & _
                                       " Removes the duplicate boundaries. For each polyline the left and right polygon attributes are added." & _
                                       " Optionally the labels of the polygons are exported as points." & _
                                       " The point attribute table contains all original attributes."
                        .Name = "LORBEVANPolygonToPolylineAdvanced"
                    End With
                ' Clean Contour Gaps is under "Polyline" and Clean Gaps (46) under "Polygon".
                ' Their Names differ by "Contour" in the middle, so neither is a prefix of the
                ' other.
                Case 96 '' implements LORBEVANCleanContourGaps
                    With pGpName
                        .Category = "Polyline"
                        .DisplayName = "Clean Contour Gaps"
                        .Description = "Cleans the gaps in datasets representing conours."
                        .Name = "LORBEVANCleanContourGaps"
                    End With
                Case 97 '' implements LORBEVANStationLines
                    With pGpName
                        .Category = "Miscellaneous"
                        .DisplayName = "Create Station Lines"
                        ' The second piece begins with a space and continues the same line. The
                        ' Description has no vbCrLf, so the length rule reads as a second
                        ' sentence.
                        .Description = "Creates station lines along the polylines of the input dataset. The station lines are perpendicular to the original polylines with user specified station distance and length." & _
                                       " The lingth can be constant or calculated from Z or M values (if the input dataset has Z or M values."
                        .Name = "LORBEVANStationLines"
                    End With
                Case 98 '' implements LORBEVANLinesFromPointDirDist
                    With pGpName
                        .Category = "Miscellaneous"
                        ' This entry is registered under the abbreviated Name
                        ' "LORBEVANLinesFromPointDirDist", which is much shorter than its
                        ' DisplayName.
                        .DisplayName = "Lines from Points Direction and Distance"
                        .Description = "Creates single segmented polylines from a point dataset that has in the attribute table fields which values represent direction and distance from each point to the target point."
                        .Name = "LORBEVANLinesFromPointDirDist"
                    End With
                Case 99 '' implements LORBEVANPointsAlongPolylines
                    With pGpName
                        .Category = "Miscellaneous"
                        .DisplayName = "Points Along Polylines"
                        ' The three pieces join into one line. The second and third each begin
                        ' with a space, giving three sentences separated by single spaces.
                        .Description = "Creates points along the polylines of the input dataset (one or two per polyline)." & _
                                       " The points are located on user specified relative distance from the start point of the polylines." & _
                                       " The user can specify an offset distance and on which side of the polylines the offset points will be created."
                        .Name = "LORBEVANPointsAlongPolylines"
                    End With
                Case 100 '' implements LORBEVANShapeZMToShape
                    With pGpName
                        .Category = "Convert"
                        .DisplayName = "Shape ZM To Shape"
                        ' The wording matches Batch Drop ZM (60) apart from "a set of" and the
                        ' plural. This is the single-dataset form.
                        .Description = "Converts a Z (M) dataset to a plain (no Z or M) dataset"
                        .Name = "LORBEVANShapeZMToShape"
                    End With
                Case 101 '' implements LORBEVANPointsToPieSegments
                    With pGpName
                        .Category = "Miscellaneous"
                        .DisplayName = "Points to Pie Segments"
                        ' Points to Pie Segments is in "Miscellaneous", while Points To Rectangles
                        ' (103) and Points To Regular Polygons (117), which also build polygons
                        ' around points, are in "Point".
                        .Description = "Creates Pie segment polygons from points, pie direction, radius and central angle."
                        .Name = "LORBEVANPointsToPieSegments"
                    End With
                Case 102 '' implements LORBEVANSpiderLink
                    With pGpName
                        .Category = "Spatial Relations and Allocation"
                        .DisplayName = "Spider Diagram Attribute Link"
                        .Description = "Creates a Spider Diagram between the points of a Center Points dataset and the features in the destination layer (points, polygons, or polylines) based on the values in the link fields in both datasets."
                        .Name = "LORBEVANSpiderLink"
                    End With
                Case 103 '' implements LORBEVANPointsToRectangles
                    With pGpName
                        .Category = "Point"
                        .DisplayName = "Points To Rectangles"
                        ' Points To Rectangles (103) and Points To Regular Polygons (117) state
                        ' the same angle convention in their text. This function stores that
                        ' convention only as display text.
                        .Description = "Creates rectangles from points in a point dataset and user defined width, height and rotation angle." & _
                                       " The angle should be in Decimal Degrees and have Polar orientation - East = 0, anti-clockwise"
                        .Name = "LORBEVANPointsToRectangles"
                    End With
                Case 104 '' implements LORBEVANFillPolygonHoles
                    With pGpName
                        .Category = "Polygon"
                        .DisplayName = "Fill Polygon Holes"
                        ' The two pieces join with the second beginning with a space. The sentence
                        ' that starts in the first piece continues into the second.
                        .Description = "Removes the holes with area smaller than user specified tolerance. If there are island polygons in the input dataset," & _
                                       " the function will create overlaps. Use the Clean Polygons afterwords to fix the problem in the topology."
                        .Name = "LORBEVANFillPolygonHoles"
                    End With
                Case 105 '' implements LORBEVANExplodeMultiPart
                    With pGpName
                        .Category = "Basic"
                        .DisplayName = "Explode Multi-part Shapes"
                        ' Explode Multi-part Shapes is in "Basic" with Move, Rotate and Scale
                        ' Shapes, not in a geometry category.
                        .Description = "Converts all multi-part features of a layer to single part ones."
                        .Name = "LORBEVANExplodeMultiPart"
                    End With
                Case 106 '' implements LORBEVANPolygonAdjacency
                    With pGpName
                        .Category = "Polygon"
                        .DisplayName = "Polygon Adjacency"
                        ' The result format, a comma-delimited list of neighbours, is described
                        ' here only. This function assigns no field or format information.
                        .Description = "Determines for each polygon of the dataset the adjacent polygons and stores the result in the attribute table as a comma delimited string." & _
                                       "If the 'Consider Touching polygons Neighbours' is checked, the polygons that have a single common point will be included in the neighbours list.  "
                        .Name = "LORBEVANPolygonAdjacency"
                    End With
                ' This entry uses the same Category, DisplayName, Description and Name pattern as
                ' the others, so it appears in the catalogue like any other tool.
                Case 107 '' implements LORBEVANReleaseLicense
                    With pGpName
                        .Category = "Miscellaneous"
                        .DisplayName = "Release License"
                        .Description = "Releases the concurrent license used."
                        .Name = "LORBEVANReleaseLicense"
                    End With
                Case 108 '' implements LORBEVANCreateConcaveHull
                    With pGpName
                        .Category = "Spatial Relations and Allocation"
                        .DisplayName = "Create Concave Hull"
                        ' Create Concave Hull and Convex Hull (69) share "Spatial Relations and
                        ' Allocation". Their Names, "LORBEVANCreateConcaveHull" and
                        ' "LORBEVANConvexHull", follow different patterns.
                        .Description = "Creates concave hull polygon for the input points dataset based on distance threshold."
                        .Name = "LORBEVANCreateConcaveHull"
                    End With
                ' "LORBEVANPointsToClusterPolygonsS" (109) and "LORBEVANPointsToClusterPolygonsC" (149)
                ' differ only in their final letter. Keep the suffix exact when looking either one
                ' up.
                Case 109 '' implements LORBEVANPointsToClusterPolygonsS
                    With pGpName
                        .Category = "Spatial Relations and Allocation"
                        .DisplayName = "Create Cluster Polygons S"
                        .Description = "Creates cluster polygons for the input points dataset based on cluster distance. Suitable for creating elongated clusters."
                        .Name = "LORBEVANPointsToClusterPolygonsS"
                    End With
                Case 110 '' implements LORBEVANAllocate
                    With pGpName
                        .Category = "Spatial Relations and Allocation"
                        .DisplayName = "Allocate"
                        ' Allocate has the shortest Name in its category. It has no geometry word
                        ' in either its DisplayName or its Name.
                        .Description = "Allocates customers to facilities based on euclidean distance."
                        .Name = "LORBEVANAllocate"
                    End With
                Case 111 '' implements LORBEVANMultipointsToPoints
                    With pGpName
                        .Category = "Convert"
                        .DisplayName = "Multipoints To Points"
                        ' The reverse of case 87 under "Convert". Here the DisplayName and the
                        ' Name are both plural.
                        .Description = "Convert Multipoints To Points."
                        .Name = "LORBEVANMultipointsToPoints"
                    End With

                ' Index 112 has no Case and returns a factory-only entry.
                Case 113 '' implements LORBEVANBufferPolylines
                    ' "LORBEVANBuffer" (154) is a leading substring of "LORBEVANBufferPolylines".
                    ' A prefix test meant for index 154 would also match this entry.
                    With pGpName
                        .Category = "Polyline"
                        .DisplayName = "Buffer Polylines"
                        .Description = "Creates buffer polygons from the polylines of the input dataset." & _
                                       " The user can specify the side of the polyline (Left, Right or Both) on which the buffer to be created as well as the shape of the buffer at the end of the polylines - Round or Flat." & _
                                       " The buffer distance (in the units of the spatial reference of the input dataset) can be entered as a number (equal for all input polylines)or a numeric field." & _
                                       " No negative buffer distance is accepted."
                        .Name = "LORBEVANBufferPolylines"
                    End With
                Case 114 '' implements LORBEVANNearFeature
                    With pGpName
                        .Category = "Spatial Relations and Allocation"
                        .DisplayName = "Near Feature"
                        ' Near Feature (114) and Closest Feature Distance (126) both measure
                        ' distance to a closest feature. Per their texts, 114 looks in a second
                        ' dataset and 126 in the same one.
                        .Description = "Calculates the distance for each feature of the Input dataset to the closest feature from the Distance dataset." & _
                                       " In the attribute table of the output the distance is recorded together with the ID of the closest feature."
                        .Name = "LORBEVANNearFeature"
                    End With
                ' Cases 115 and 116 are the two directions between polylines and multipoints. Each
                ' has its own Name under "Convert" at consecutive indices.
                Case 115 '' implements LORBEVANPolylineToMultipoint
                    With pGpName
                        .Category = "Convert"
                        .DisplayName = "Polyline To Multipoint"
                        .Description = "Converts a polygon data set to a polyline shapefile. Preserves the attributes."
                        .Name = "LORBEVANPolylineToMultipoint"
                    End With
                Case 116 '' implements LORBEVANMultipointToPolyline
                    With pGpName
                        .Category = "Convert"
                        .DisplayName = "Multipoint To Polyline"
                        .Description = "Converts a polygon data set to a polyline shapefile. Preserves the attributes."
                        .Name = "LORBEVANMultipointToPolyline"
                    End With
                Case 117 '' implements LORBEVANPointsToRegularPolygons
                    With pGpName
                        .Category = "Point"
                        .DisplayName = "Points To Regular Polygons"
                        .Description = "Creates regular polygons from points in a point dataset and user defined number of sides,size (radius of the inscribed/circumscribed circle or side length).The rotation rotation angle (if used) should be in Decimal Degrees and have Polar orientation - East = 0, anti-clockwise"
                        .Name = "LORBEVANPointsToRegularPolygons"
                    End With
                ' Cases 118 to 120 are the in-polygon grid entries. Their Descriptions list the
                ' same rotation choices: constant angle, angle field, longest axis or longest
                ' side.
                Case 118 '' implements LORBEVANPointGridsInPolygons
                    With pGpName
                        .Category = "Sampling"
                        .DisplayName = "Point Grids In Polygons"
                        .Description = "Creates point grids within the polygons of the input datasets. The distance between the points can be constant number or different for each polygon based on a field in the polygon attribute table).The grid can be rotated with a constant angle or different for each polygon based on an angle field, along the longest axis or longest side of the polygons."
                        .Name = "LORBEVANPointGridsInPolygons"
                    End With
                Case 119 '' implements LORBEVANUniformPointsInPolygons
                    With pGpName
                        .Category = "Sampling"
                        .DisplayName = "Uniform Points In Polygons"
                        .Description = "Creates regularly spaced points inside polygons based on user defined number of points per polygon. The distance between the points is interpolated for each polygon).The resulting point grid can be rotated with a constant angle or different for each polygon based on an angle field, along the longest axis or longest side of the polygons."
                        .Name = "LORBEVANUniformPointsInPolygons"
                    End With
                Case 120 '' implements LORBEVANSquareGridsInPolygons
                    With pGpName
                        .Category = "Sampling"
                        .DisplayName = "Square Grids In Polygons"
                        .Description = "Creates square grids within the polygons of the input datasets. The side of the squares can be constant number or different for each polygon based on a field in the polygon attribute table).The grid can be rotated with a constant angle or different for each polygon based on an angle field, along the longest axis or longest side of the polygons."
                        .Name = "LORBEVANSquareGridsInPolygons"
                    End With
                ' Create Tiles Extent (121) and Create Tiles Origin (122) repeat the Extents and
                ' Origin pairing of 62 to 65 under "Sampling". Here Extents comes first.
                Case 121 '' implements LORBEVANCreateTilesExtent
                    With pGpName
                        .Category = "Sampling"
                        .DisplayName = "Create Tiles Extent"
                        ' The statement continues after "&" without a trailing underscore. Both
                        ' continuation forms used in this file join the pieces into a single
                        ' Description string.
                        .Description = "Creates a regular polygon grid with user defined extents,tile size and shape." &
                                        "The user needs to specify the tile shape (triangle, square or hexagon), size ( radius of inscribed or circumscribed circle or side) and orientation."
                        .Name = "LORBEVANCreateTilesExtent"
                    End With
                Case 122 '' implements LORBEVANCreateTilesOrigin
                    With pGpName
                        .Category = "Sampling"
                        .DisplayName = "Create Tiles Origin"
                        .Description = "Creates a regular polygon grid with user defined origin, number of columns and rows." &
                                        "The user needs to specify the tile shape (triangle, square or hexagon), size ( radius of inscribed or circumscribed circle or side) and orientation."
                        .Name = "LORBEVANCreateTilesOrigin"
                    End With
                ' Polygons To Equal Area Circles (123) and Polygons To Maximum Inscribed Circles
                ' (143) are both circle outputs in "Miscellaneous". The Name at 143 starts
                ' "PolygonTo", singular, while 123 uses "PolygonsTo".
                Case 123 '' implements LORBEVANPolygonsToEqualAreaCircles
                    With pGpName
                        .Category = "Miscellaneous"
                        .DisplayName = "Polygons To Equal Area Circles"
                        .Description = "Creates a circular polygon with the same area as the corresponding polygon from the input feature class." &
                                        " The center of the circle is located in the centroid of the original polygon." &
                                        "Attributes of the original features are transferred to the resulting polygons."
                        .Name = "LORBEVANPolygonsToEqualAreaCircles"
                    End With
                Case 124 '' implements LORBEVANDeleteMultipleFields
                    With pGpName
                        .Category = "Fields"
                        .DisplayName = "Delete Multiple Fields"
                        ' Delete Multiple Fields (124) and Copy Fields (125) are adjacent "Fields"
                        ' entries. Neither Name is a prefix of any other Name in this function.
                        .Description = "Deletes multiple fields from a feature class. The operation can be performed directly on the source dataset or a new feature class can be created."
                        .Name = "LORBEVANDeleteMultipleFields"
                    End With
                Case 125 '' implements LORBEVANCopyFields
                    With pGpName
                        .Category = "Fields"
                        .DisplayName = "Copy Fields"
                        .Description = "Copies the user selected fields from the source feature class to the target one"
                        .Name = "LORBEVANCopyFields"
                    End With
                Case 126 '' implements LORBEVANClosestFeatureDistance
                    With pGpName
                        .Category = "Spatial Relations and Allocation"
                        .DisplayName = "Closest Feature Distance"
                        ' This entry and Near Feature (114) are in the same category. Their texts
                        ' differ in whether the closest feature is searched in the same feature
                        ' class or in another.
                        .Description = "Calculates the distance for each feature of a feature class to the closest feature from the same feature class (Point, Polyline or Polygon)"
                        .Name = "LORBEVANClosestFeatureDistance"
                    End With
                ' Index 127 has no Case and returns a factory-only entry.
                Case 128 '' implements LORBEVANMoveShapes
                    ' Move, Rotate and Scale Shapes occupy 128 to 130 under "Basic". They are
                    ' consecutive in index and end with "Shapes" in both DisplayName and Name.
                    With pGpName
                        .Category = "Basic"
                        .DisplayName = "Move Shapes"
                        .Description = "Moves the features of a feature class according to user specified translation vector (From and To points)."
                        .Name = "LORBEVANMoveShapes"
                    End With
                Case 129 '' implements LORBEVANRotateShapes
                    With pGpName
                        .Category = "Basic"
                        .DisplayName = "Rotate Shapes"
                        .Description = "Rotates the features of a feature layer according to user specified rotation point and angle"
                        .Name = "LORBEVANRotateShapes"
                    End With
                Case 130 '' implements LORBEVANScaleShapes
                    With pGpName
                        .Category = "Basic"
                        .DisplayName = "Scale Shapes"
                        .Description = "Scales the features of a feature layer according to user specified anchor point" & ChrW(160) & " X and Y scale factors"
                        .Name = "LORBEVANScaleShapes"
                    End With
                Case 131 '' implements LORBEVANRedefineFields
                    With pGpName
                        .Category = "Fields"
                        .DisplayName = "Redefine Fields"
                        ' The Description is a short phrase without a full stop. Case 30 also
                        ' covers renaming, but it has a separate Name and index.
                        .Description = "Change field names and definitions"
                        .Name = "LORBEVANRedefineFields"
                    End With
                ' For pIndex = 132 the returned Name is "LORBEVANClip" and the Category is
                ' "Overlay", the same group as Batch Clip at 52.
                Case 132 ''implements  Clip
                    With pGpName
                        .Category = "Overlay"
                        .DisplayName = "Clip"
                        .Description = "Clips a feature class with the features of a polygon feature class."
                        ' The trailing comment says only "Clip". The name actually registered is
                        ' "LORBEVANClip", with the same "LORBEVAN" prefix as every other entry.
                        .Name = "LORBEVANClip"
                    End With

                ' Index 133 has no Case and returns a factory-only entry.
                Case 134 '' implements LORBEVANSnapPolygons
                    ' The first Description piece ends with two spaces, which separate it from the
                    ' "Note:" sentence once the pieces are joined.
                    With pGpName
                        .Category = "Polygon"
                        .DisplayName = "Snap Polygons"
                        .Description = "Snaps the features of  a polygon layer to another layer (Point, Polyline or Polygon)  " & _
                                       "Note: If the 'Insert New Vertices' option is used the polygons will be cleaned from ovrlaps."
                        .Name = "LORBEVANSnapPolygons"
                    End With
                Case 135 '' implements LORBEVANCleanPoints
                    With pGpName
                        .Category = "Point"
                        .DisplayName = "Clean Points"
                        ' Clean Points is filed under "Point". Clean Polygons (0) and Clean
                        ' Polylines (1) are filed under their own geometry categories, so the
                        ' three clean entries are spread over three groups.
                        .Description = "Removes the duplicate points from a point feature data set."
                        .Name = "LORBEVANCleanPoints"
                    End With
                Case 136 '' implements LORBEVANDissolvePolygons
                    With pGpName
                        .Category = "Polygon"
                        .DisplayName = "Dissolve Polygons"
                        ' Dissolve Polygons is in "Polygon". Clean Pseudo Nodes (10), whose text
                        ' also describes a dissolve, is in "Polyline".
                        .Description = "Dissolves a polygon layer using user specified dissolve fields."
                        .Name = "LORBEVANDissolvePolygons"
                    End With
                ' Indices 137 and 138 have no Case and return factory-only entries.
                Case 139 '' implements LORBEVANConnectUnstructuredPoints
                    ' Connect Unstructured Points (139), Connect To Closest Point (140) and Find
                    ' Closest Point (141) are consecutive here. Each has its own Name beginning
                    ' after "LORBEVAN" with a different verb or phrase.
                    With pGpName
                        .Category = "Spatial Relations and Allocation"
                        .DisplayName = "Connect Unstructured Points"
                        .Description = "Connects points representing linear features to create network. The input points do not need to have assigned IDs or order."
                        .Name = "LORBEVANConnectUnstructuredPoints"
                    End With
                ' Per their texts, Connect To Closest Point creates connections while Find Closest
                ' Point (141) stores the neighbour's ID and distance. Both work within a single
                ' point class.
                Case 140 '' implements LORBEVANConnectToClosestPoint
                    With pGpName
                        .Category = "Spatial Relations and Allocation"
                        .DisplayName = "Connect To Closest Point"
                        .Description = "Connects each point from a point feature class to its closest neighbor."
                        .Name = "LORBEVANConnectToClosestPoint"
                    End With
                Case 141 '' implements LORBEVANFindClosestPoint
                    With pGpName
                        .Category = "Spatial Relations and Allocation"
                        .DisplayName = "Find Closest Point"
                        .Description = "Assigns for each point from a point feature class the ID of it closest neighbor and the distance to it."
                        .Name = "LORBEVANFindClosestPoint"
                    End With
                Case 142 '' implements LORBEVANPolylineCharacteristics
                    With pGpName
                        .Category = "Polyline"
                        .DisplayName = "Polyline Characteristics"
                        ' Unlike case 89, this Description names no specific measures. It is a
                        ' single literal under "Polyline".
                        .Description = "Calculates some characteristics of the polylines from a polyline dataset."
                        .Name = "LORBEVANPolylineCharacteristics"
                    End With
                Case 143 '' implements LORBEVANPolygonToMaxInscribedCircles
                    With pGpName
                        .Category = "Miscellaneous"
                        .DisplayName = "Polygons To Maximum Inscribed Circles"
                        .Description = "Creates a circular polygon that represents the largest circle that can fit in the corresponding polygon from the input feature class." &
                                        " Attributes of the original features are transferred to the resulting polygons."
                        .Name = "LORBEVANPolygonToMaxInscribedCircles"
                    End With
                ' Flip PolylineZ is in "Polyline". Its Name, "LORBEVANFlipPolylineZ", keeps the Z
                ' suffix from the DisplayName with the space removed.
                Case 144 '' implements LORBEVANFlipPolylineZ
                    With pGpName
                        .Category = "Polyline"
                        .DisplayName = "Flip PolylineZ"
                        .Description = "Changes the directions of the polylines from a PolylineZ feature class. In the resulting dataset all polylines will be oriented Up or Down slope."
                        .Name = "LORBEVANFlipPolylineZ"
                    End With
                Case 145 '' implements LORBEVANFieldMarkDuplicates
                    With pGpName
                        .Category = "Fields"
                        .DisplayName = "Field Mark Duplicates"
                        ' Field Mark Duplicates is the last "Fields" entry. It is unrelated by
                        ' Name to Remove Duplicates (66) and Clean Points (135).
                        .Description = "Marks records with the same value in the user specified field"
                        .Name = "LORBEVANFieldMarkDuplicates"
                    End With
                ' This mirrors case 12 with "polygon boundaries" in place of "polyline". It uses
                ' the same ChrW(160) placement inside the parenthesis.
                Case 146 '' implements LORBEVANDensifyPolygons
                    With pGpName
                        .Category = "Polygon"
                        .DisplayName = "Densify Polygons"
                        .Description = "Densifies ( adds vertices to" & ChrW(160) & " polygon boundaries at a user-specified tolerance ) the features of a polygon dataset."
                        .Name = "LORBEVANDensifyPolygons"
                    End With
                ' The T-Spline polygon entry shares the ChrW(160) description pattern with cases
                ' 78 and 148. Only the algorithm name and the Name suffix differ.
                Case 147 '' implements LORBEVANSmoothPolygonsTS
                    With pGpName
                        .Category = "Polygon"
                        .DisplayName = "Smooth Polygons T-Spline"
                        .Description = "Smoothes" & ChrW(160) & " the features of a polygon layer using T-Spline algorithm"
                        .Name = "LORBEVANSmoothPolygonsTS"
                    End With
                ' With this case, polygon smoothing has Bezier, B-Spline and T-Spline entries,
                ' matching the polyline set at 4 to 6. The Name suffixes here are "BS", "TS" and
                ' the full word "Bezier".
                Case 148 '' implements LORBEVANSmoothPolygonsBezier
                    With pGpName
                        .Category = "Polygon"
                        .DisplayName = "Smooth Polygons Bezier"
                        .Description = "Smoothes" & ChrW(160) & " the features of a polygon layer using Bezier algorithm"
                        .Name = "LORBEVANSmoothPolygonsBezier"
                    End With
                ' The "C" suffix separates this Name from index 109, which has the same
                ' DisplayName apart from the final letter.
                Case 149 '' implements LORBEVANPointsToClusterPolygonsC
                    With pGpName
                        .Category = "Spatial Relations and Allocation"
                        .DisplayName = "Create Cluster Polygons C"
                        .Description = "Creates cluster polygons for the input points dataset based on cluster distance." &
                                        " First the centers of the clusters are defined and then the points belonging to each cluster are grouped and represented as polygons."
                        .Name = "LORBEVANPointsToClusterPolygonsC"
                    End With
                ' Cases 150 to 152 each name two output kinds in their Description. The choice of
                ' output is not stored on the entry, so each index still gives one Name.
                Case 150 '' implements LORBEVANImportFromMapInfo
                    With pGpName
                        .Category = "Import-Export"
                        .DisplayName = "Import From MapInfo"
                        .Description = "Converts a MapInfo (MID or TAB)file to shapefiles or FileGDB feature classes."
                        .Name = "LORBEVANImportFromMapInfo"
                    End With
                Case 151 '' implements LORBEVANImportFromDXF
                    With pGpName
                        .Category = "Import-Export"
                        .DisplayName = "Import From DXF"
                        .Description = "Converts a Autodesk DXF files to shapefiles or FileGDB feature classes."
                        .Name = "LORBEVANImportFromDXF"
                    End With
                Case 152 '' implements LORBEVANGenerate
                    With pGpName
                        .Category = "Import-Export"
                        .DisplayName = "Generate"
                        .Description = "Generates a shapefile or FileGDB feature class from an ArcInfo generate format text file."
                        .Name = "LORBEVANGenerate"
                    End With
                ' Polygons To Deepest Points is the last "Miscellaneous" entry. Like 123 and 143,
                ' it turns each polygon into a single derived shape, per its text.
                Case 153 '' implements LORBEVANPolygonsToDeepestPoints
                    With pGpName
                        .Category = "Miscellaneous"
                        .DisplayName = "Polygons To Deepest Points"
                        .Description = "Converts each polygon to a single point - the inside point farthest to the boundary."
                        .Name = "LORBEVANPolygonsToDeepestPoints"
                    End With

                ' "LORBEVANBuffer" is a separate entry from "LORBEVANBufferPolylines" at index 113. The
                ' two have different Names and categories.
                Case 154 '' implements LORBEVANBuffer
                    With pGpName
                        .Category = "Basic"
                        .DisplayName = "Buffer"
                        ' After the first piece, each piece begins with a space, giving one line
                        ' of three sentences. The last sentence states a rule about negative
                        ' distances that this function itself does not apply.
                        .Description = "Creates buffer polygons from the features of the input dataset." & _
                                        " The buffer distance (in the units of the Spatial Reference of the input) can be entered as a number or a field." & _
                                        " Negative buffer distance is accepted only for polygon inputs."
                        .Name = "LORBEVANBuffer"
                    End With

                ' Intersect Polygons is the last "Overlay" entry and one of the final three
                ' indices handled.
                Case 155 '' implements LORBEVANIntersectPolygons
                    With pGpName
                        .Category = "Overlay"
                        .DisplayName = "Intersect Polygons"
                        .Description = "Creates the intersection of two polygon datasets."
                        .Name = "LORBEVANIntersectPolygons"
                    End With


                ' 156 is the highest index handled. Any larger pIndex matches no Case and returns
                ' a factory-only entry.
                Case 156 '' implements LORBEVANTransferPolylineAttributes
                    ' For pIndex = 156 the entry gets Category "Spatial Relations and Allocation"
                    ' and Name "LORBEVANTransferPolylineAttributes". For pIndex = 157 nothing in
                    ' the Select runs, and only the factory is set.
                    With pGpName
                        .Category = "Spatial Relations and Allocation"
                        .DisplayName = "Transfer Polyline Attributes"
                        .Description = "Transfers the attributes from the Source dataset to the Target based on the spatial relations."
                        .Name = "LORBEVANTransferPolylineAttributes"
                    End With

            End Select
            ' This is placed after End Select so it runs for every index, matched or not. If it
            ' were moved into the individual cases, unmatched indices would come back with no
            ' factory at all.
            pGpName.Factory = pFactory
            ' The entry is returned through the IGPFunctionName view of the object whose IGPName
            ' properties were filled in above.
            Return pFunctionName
        Catch
            ' This line is reached for any exception raised in the Try. The partly filled entry is
            ' not returned, so the caller receives Nothing and must handle that case rather than
            ' an entry with empty fields.
            Return Nothing
        End Try
    End Function
End Module
