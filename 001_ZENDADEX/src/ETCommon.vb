Imports System.Globalization
Imports System.Runtime.InteropServices
Imports System.Windows.Forms
Imports ESRI.ArcGIS.CatalogUI
Imports ESRI.ArcGIS.esriSystem
Imports ESRI.ArcGIS.Geodatabase
Imports ESRI.ArcGIS.Geometry

Module ETCommon

    '''%==============================================================================
    '''%=========================   BASIC TOUCH FUNCTIONS  ===========================
    '''%==============================================================================


    '''%=========================================================
    <Runtime.InteropServices.ComVisible(False)>
    Friend Structure layerDetails

#Region "Details"

#Region "General"
        ''' <summary>
        ''' As a Structure, this is copied on assignment and ByVal passing. The feature class,
        ''' lists, dictionary and other reference fields in a copy still point to the same objects.
        ''' </summary>
        Dim layerName As String '                  ' Name of the layer (i.e. (Geometry), as shown in ArcMap TOC)
        Dim layerType As String '                  ' Point, Line, Polygon, Multipatch?
        Dim layerFC As IFeatureClass '             ' The actual feature class.
        Dim layerFields As List(Of String) '       ' All the field names (of all types) in the layer. Used to populate the ListItem List box.
        Dim numFields As List(Of String) '         ' All of the field names that are INTEGER or DOUBLE only.
        Dim hasZ As Boolean
        Dim spatialReference As ISpatialReference2
        Dim projectionType As String '             ' Projected, Geographic, Unknown or User-Defined
        Dim transParam As IGeoTransformation '     ' Trans params needed to re-project USER-DEFINED coord-sys data.
        Dim transDirection As Integer '            ' Trans Direction for USER DEFINED coords.
        Dim layerNameField As String '             ' The field a user has chosen to use as a "name" of features instead of point number (i.e. PointID).
        Dim layerTransparency As Integer '         ' (0 - 100%), where 100% is fully transparent. (used in .kml Style string)

#Region "KML Paramaters"

        Dim layerZFrom As String '                 ' Which layer, if any, to populate the Z/Elevation value.
        Dim layerZValue As String '                ' Name of Z Value field.
        Dim constZValue As Double '                ' Constant Z Value.
        Dim layerZUnits As String '                ' Feet or Meters
        Dim settingAltitude As String '            ' Layer Style XML metadata does not handle or report a 0 Relative Altitude value, only no value (as a WHOLE) or some other value. This variable will set a value that we know we need to test for.
        Dim bExtrude As Boolean '                  ' Extrude Setting
        Dim bLabel As Boolean '                    ' Label by Point Name
        Dim labelSymbol As String '                ' Which point symbol will show a label
        Dim labelScale As Double '                 ' The scale at which point labels show.

#End Region
#End Region

#Region "KMZ Paramaters"

        Dim styleDictionary As Dictionary(Of String, String) '  KeyValue pairs of LayerID - KML Definition

#End Region

#End Region

    End Structure

#Region "Read Windows Registry Entries"

    ''' <summary>
    ''' Declare marshals the ByRef Boolean as a 4-byte Win32 BOOL, matching the kernel32 signature.
    ''' </summary>
    Declare Function IsWow64Process Lib "kernel32.dll" (ByVal process As IntPtr, ByRef wow64Process As Boolean) As Boolean

#End Region

#Region "Get SHAPE Type as String"

    '''%=========================================================
    '''% FUNCTION	:	ET_GetShapeType() -- Get the geometry type of a feature class as a string
    '''% NOTE		:	System Utility Function
    '''% INPUT		:	pInFeatureClass as IFeatureClass
    '''% OUTPUT	:	STRING (Polygon, Polyline, Point, Multipoint or Unknown)
    '''%========================================================= 
    Friend Function ET_GetShapeType(ByVal pInFeatureClass As IFeatureClass) As String

        Try

            ' Multipatch and any other geometry type give "Unknown". A failure, such as a Nothing
            ' class, gives an empty string, so callers can tell the two apart.
            If pInFeatureClass.ShapeType = esriGeometryType.esriGeometryPolygon Then
                ET_GetShapeType = "Polygon"
            Else
                If pInFeatureClass.ShapeType = esriGeometryType.esriGeometryPolyline Then
                    ET_GetShapeType = "Polyline"
                Else
                    If pInFeatureClass.ShapeType = esriGeometryType.esriGeometryPoint Then
                        ET_GetShapeType = "Point"
                    Else
                        If pInFeatureClass.ShapeType = esriGeometryType.esriGeometryMultipoint Then
                            ET_GetShapeType = "Multipoint"
                        Else
                            ET_GetShapeType = "Unknown"
                        End If
                    End If
                End If
            End If

        Catch ex As Exception

            ET_GetShapeType = String.Empty

        End Try

    End Function

#End Region

#Region "Get Source FeatureClass Type"

    '''%=========================================================
    '''% FUNCTION	:	ET_GetSourceType() -- Get the layer type (GDB or Shapefile) so it can be used later.
    '''% NOTE		:	System Utility Function
    '''% INPUT		:	pFeatureClass as IFeatureClass
    '''% OUTPUT	:	STRING
    '''%=========================================================
    Friend Function ET_GetSourceType(ByVal pFeatureClass As IFeatureClass) As String

        Dim pFDS As IDataset

        Try

            pFDS = pFeatureClass.FeatureDataset

            ' A standalone geodatabase feature class also has no feature dataset, but it has a
            ' class ID. Both conditions are evaluated because And does not short-circuit.
            If pFDS Is Nothing And pFeatureClass.FeatureClassID = -1 Then   '    A Shapefile will not have a Feature Dataset, nor have a FeatureClassID.
                ET_GetSourceType = "Shapefile"
            Else
                ET_GetSourceType = "GDB"
            End If

        Catch ex As Exception

            ' A Nothing feature class ends here.
            ET_GetSourceType = "Unknown"

        Finally

            pFDS = Nothing

        End Try

    End Function

#End Region

#Region "Validate Field Names"

    '''%=========================================================
    '''% FUNCTION	:	ET_ValidateFCName -- return a valid table name
    '''% NOTE		:	System Utility Function
    '''% INPUT		:	sName as STRING
    '''% 	        :   pFWS as IFeatureWorkspace
    '''% OUTPUT	:	STRING
    '''%=========================================================
    Friend Function ET_ValidateFCName(ByRef sName As String, ByRef pFWS As IFeatureWorkspace) As String
        Try

            Dim iReturn As Integer
            Dim resultName As String = String.Empty
            Dim fldCheck As IFieldChecker
            fldCheck = New FieldChecker
            fldCheck.ValidateWorkspace = pFWS
            iReturn = fldCheck.ValidateTableName(sName, resultName)

            ' A nonzero result means the checker reported a problem and produced a replacement
            ' name in resultName. The caller's sName is returned unchanged when it is valid.
            If iReturn > 0 Then
                ET_ValidateFCName = resultName
            Else
                ET_ValidateFCName = sName
            End If

        Catch ex As Exception

            ' An empty string signals that validation itself failed.
            ET_ValidateFCName = String.Empty

        End Try
    End Function

#End Region

#Region "Get ArcGIS Version"

    '''%=========================================================
    '''% FUNCTION	:	ET_GetArcGISVersion() -- reads the Version value from the registry
    '''% NOTE		:	System Utility Function
    '''% INPUT		:	
    '''% OUTPUT	:	STRING
    '''%========================================================= 
    Friend Function ET_GetArcGISVersion() As String

        Dim sVer As Object

        ' For a 32-bit process on 64-bit Windows, HKEY_LOCAL_MACHINE\SOFTWARE is redirected to the
        ' 32-bit registry view.
        sVer = My.Computer.Registry.GetValue("HKEY_LOCAL_MACHINE\SOFTWARE\ESRI\ArcGIS", "RealVersion", Nothing)
        ET_GetArcGISVersion = CStr(sVer)

    End Function

#End Region

#Region "Get Installation Directory"

    '''%=========================================================
    '''% FUNCTION	:	ET_GetArcGISInstallDir() -- reads the InstallDir value from the registry
    '''% NOTE		:	System Utility Function
    '''% INPUT		:	
    '''% OUTPUT	:	STRING
    '''%========================================================= 
    Friend Function ET_GetArcGISInstallDir() As String

        Dim sInstDir As Object
        ' The same 32-bit registry redirection applies to this read.
        sInstDir = My.Computer.Registry.GetValue("HKEY_LOCAL_MACHINE\SOFTWARE\ESRI\ArcGIS", "InstallDir", Nothing)

        ET_GetArcGISInstallDir = CStr(sInstDir)

    End Function

#End Region

#Region "Get Input Coord System Units"

    '''%=========================================================
    '''% FUNCTION	:	ET_GetCoordUnits() -- Find out what linear unit arc currently has set.
    '''% NOTE		:	System Utility Function
    '''% INPUT		:	Spatial reference object
    '''% OUTPUT	:	String
    '''%=========================================================
    Friend Function ET_GetCoordUnits(ByVal inSref As ISpatialReference) As String

        Try

            Dim pPCS As IProjectedCoordinateSystem
            Dim pGCS As IGeographicCoordinateSystem

            Dim pUnit As IUnit

            ' A Nothing reference and one whose name is "Unknown" in any case both give "UNKNOWN".
            If inSref Is Nothing Then
                ET_GetCoordUnits = "UNKNOWN"
                Exit Function
            ElseIf inSref.Name.ToUpper = "UNKNOWN" Then
                ET_GetCoordUnits = "UNKNOWN"
                Exit Function
            End If

            If TypeOf inSref Is IProjectedCoordinateSystem Then
                pPCS = inSref
                pUnit = pPCS.CoordinateUnit
            Else
                ' Anything not projected is cast as geographic. A failing cast ends in the Catch
                ' as "UNKNOWN".
                pGCS = CType(inSref, IGeographicCoordinateSystem)
                pUnit = pGCS.CoordinateUnit
            End If
            ET_GetCoordUnits = UCase(pUnit.Name)

        Catch ex As Exception

            ET_GetCoordUnits = "UNKNOWN"

        End Try

    End Function

#End Region

#Region "Calculate Fuzzy Tolerance"

    '''%=========================================================
    '''% FUNCTION	:	ET_CalcFuzzyToleranceFC2() -- Calculate the fuzzy tolerance
    '''% NOTE		:	System Utility Function
    '''% INPUT		:	inFeatureClass As IFeatureClass
    '''% OUTPUT	:	DOUBLE
    '''%=========================================================
    Friend Function ET_CalcFuzzyToleranceFC2(ByVal inFeatureClass As IFeatureClass) As Double
        Try

            Dim pGeoDS As IGeoDataset
            Dim lCount As Integer
            Dim x As Double
            Dim y As Double
            Dim pEnv As IEnvelope
            Dim pSref As ISpatialReference
            Dim dFuzzy As Double

            pGeoDS = inFeatureClass
            pSref = pGeoDS.SpatialReference

            lCount = inFeatureClass.FeatureCount(Nothing)

            ' FeatureCount(Nothing) counts every feature. An empty class returns 0 without reading
            ' the extent.
            If lCount = 0 Then      ' No features, set the fuzzy tolerance to nothing
                ET_CalcFuzzyToleranceFC2 = 0.0#
                Exit Function
            End If

            Dim pEnvLayer As IEnvelope
            pEnvLayer = pGeoDS.Extent
            pEnvLayer.SpatialReference = pSref

            pEnv = pEnvLayer

            If pEnvLayer.IsEmpty = False Then

                x = pEnv.Width
                y = pEnv.Height

                ' A zero-width or zero-height extent, such as a single point or points on one
                ' horizontal or vertical line, gives 0 rather than the 1e-9 used for an empty
                ' extent.
                If x <= 0.0# Or y <= 0.0# Then
                    ET_CalcFuzzyToleranceFC2 = 0.0#
                    Exit Function
                Else
                    ' The tolerance is the mean of width and height divided by one million: a 1000
                    ' x 3000 extent gives 4000 / 2000000 = 0.002.
                    dFuzzy = (x + y) / 2000000.0#
                End If
            Else

                dFuzzy = 0.000000001

            End If

            ET_CalcFuzzyToleranceFC2 = dFuzzy

        Catch

            ' Any failure, including a Nothing feature class, returns the same 1e-9 as an empty
            ' extent.
            ET_CalcFuzzyToleranceFC2 = 0.000000001

        End Try


    End Function

#End Region

#Region "Utility to Compare GCS Spatial References"

    '''%=========================================================
    '''% FUNCTION	:	ET_CompareGCS() -- Compare only UnderlyingGCS of the spatial references
    '''% NOTE		:	System Utility Function
    '''% INPUT		:	ISpatialReference
    '''%               ISpatialReference
    '''% OUTPUT	:	BOOLEAN
    '''%========================================================= 
    Friend Function ET_CompareGCS(ByVal pSref1 As ISpatialReference, ByVal pSref2 As ISpatialReference) As Boolean

        Dim pDS1 As IGeographicCoordinateSystem = Nothing
        Dim pDS2 As IGeographicCoordinateSystem = Nothing
        Dim psrefND1 As Long
        Dim psrefND2 As Long
        Dim psrefN1 As String
        Dim psrefN2 As String

        Dim pSrefPCS1 As IProjectedCoordinateSystem = Nothing
        Dim pSrefPCS2 As IProjectedCoordinateSystem = Nothing

        Try

            ' A missing spatial reference on either side is a mismatch here, unlike
            ' ET_CompareSrefs which treats it as a match.
            If pSref1 Is Nothing Or pSref2 Is Nothing Then
                ET_CompareGCS = False
                Exit Function
            End If

            'FIRST, BE SURE NEITHER OF THESE IS AN UNPROJECTED DATA OBJECT.
            If TypeOf pSref1 Is IUnknownCoordinateSystem Or TypeOf pSref2 Is IUnknownCoordinateSystem Then
                ET_CompareGCS = True   '' Two Unknown coordinate systems are the same; either unknown coordinate system and anything else is also a positive match.
                'However, if both are unknown, then RETURN A TRUE;  If one is unknown and one is not, return a TRUE because we will not want to project to/from unknown
                '  Therefore, return TRUE when either sRef1 or sRef2 is unknown. Return FALSE to force all testing to inner workings.
                Exit Function
            End If

            If TypeOf pSref1 Is IUnknownCoordinateSystem And TypeOf pSref2 Is IUnknownCoordinateSystem Then     '' return TRUE if both are Unknown coordinate systems.
                ET_CompareGCS = True
                Exit Function
            End If

            If TypeOf pSref2 Is IGeographicCoordinateSystem Then
                pDS2 = pSref2
                psrefND2 = pDS2.Datum.FactoryCode
                psrefN2 = pDS2.Name
            ElseIf TypeOf pSref2 Is IProjectedCoordinateSystem Then
                pSrefPCS2 = pSref2
                psrefN2 = pSrefPCS2.GeographicCoordinateSystem.Name
                psrefND2 = pSrefPCS2.GeographicCoordinateSystem.Datum.FactoryCode
            End If

            If TypeOf pSref1 Is IGeographicCoordinateSystem Then
                pDS1 = pSref1
                psrefND1 = pDS1.Datum.FactoryCode
                psrefN1 = pDS1.Name
            ElseIf TypeOf pSref1 Is IProjectedCoordinateSystem Then
                pSrefPCS1 = pSref1
                psrefN1 = pSrefPCS1.GeographicCoordinateSystem.Name
                psrefND1 = pSrefPCS1.GeographicCoordinateSystem.Datum.FactoryCode
            End If

            ' Only the datum factory codes decide the result. Names are read but take no part. A
            ' reference that is neither geographic nor projected keeps a code of 0.
            If psrefND1 = psrefND2 Then
                ET_CompareGCS = True
            Else
                ET_CompareGCS = False
            End If

        Catch

            ET_CompareGCS = False
            Exit Function

        Finally

        End Try

    End Function

#End Region

#Region "Get a SREF From User"

    '''%=========================================================
    '''% FUNCTION	:	ET_GetUserSRef() -- Shows the SREF Dialog
    '''% NOTE		:	System Utility Function
    '''% INPUT		:	pInSref As ISpatialReference
    '''%				bXY As Boolean
    '''%				bZ As Boolean
    '''%				bM As Boolean
    '''%				hParent As Integer
    '''% OUTPUT	:	ISpatialReference
    '''%========================================================= 
    Friend Function ET_GetUserSRef(ByVal pInSref As ISpatialReference, ByVal bXY As Boolean, ByVal bZ As Boolean, ByVal bM As Boolean, ByVal hParent As Integer) As ISpatialReference

        Dim pSR As ISpatialReference
        Dim pEnum As ISpatialReferenceDialog2

        Try

            ' The dialog is given an unknown coordinate system when no reference is supplied.
            If pInSref Is Nothing Then
                pInSref = New UnknownCoordinateSystem
            End If

            pEnum = New SpatialReferenceDialog
            pSR = pEnum.DoModalEdit(pInSref, bXY, bZ, bM, False, True, True, True, hParent)

            ET_GetUserSRef = pSR

        Catch

            ET_GetUserSRef = Nothing

        Finally

            ' Clearing pSR does not change the result, which was already assigned.
            pEnum = Nothing
            pSR = Nothing

        End Try

    End Function

#End Region  ' End the Get user-defined spatial reference code.

#Region "Check Numeric Field Type when adding values on form"

    '''%=========================================================
    '''% FUNCTION	:	ET_CheckNumber() -- Only allow Valid Numbers in a Text Box
    '''% NOTE		:	System Utility Function
    '''% INPUT		:	tbox as ref TEXTBOX
    '''% 	        :   ch as CHAR
    '''% OUTPUT	:	BOOLEAN (True rejects the character)
    '''%========================================================= 
    Friend Function ET_CheckNumber(ByRef tBox As TextBox, ByVal ch As Char, Optional bMinus As Boolean = False) As Boolean

        ' Returns True to reject the key, for use as the Handled flag of a KeyPress event. Control
        ' keys such as Backspace fall through every branch and leave the default False.
        Dim sRegionName As String
        Dim cRegionSep As Char
        Dim ci As Globalization.CultureInfo = CultureInfo.CurrentCulture
        sRegionName = ci.DisplayName
        cRegionSep = ci.NumberFormat.NumberDecimalSeparator.Chars(0)

        'check input to ensure only numbers, plus and minus sign.
        If IsNumeric(ch) Then
            ' don't allow the user to enter an invalid number format
            ET_CheckNumber = Not IsNumeric(tBox.Text & ch)

        ElseIf ch = cRegionSep Then
            ' The separator is accepted when it replaces a selected separator or when appending it
            ' still leaves a number.
            If Not (tBox.SelectedText = cRegionSep Or IsNumeric(tBox.Text & ch)) Then
                ET_CheckNumber = True
            End If

        ElseIf ch = "-" Then                        '' ALLOW THE FIRST NEGATIVE CHARACTER TO GET IN THE FIELD
            ' A minus is accepted only when bMinus is set and the caret is at the start. The text
            ' is not checked for an existing minus.
            If bMinus = True Then
                'Only allow the first position to have the negative sign.
                If tBox.SelectionStart = 0 Then
                    ET_CheckNumber = False
                Else
                    ET_CheckNumber = True
                End If
            Else
                ET_CheckNumber = True
            End If

        ElseIf Not Char.IsControl(ch) Then
            ' don't allow other data
            ET_CheckNumber = True
        End If

    End Function

#End Region

#Region "Check Integer field type when adding values on form"

    '''%=========================================================
    '''% FUNCTION	:	ET_CheckInteger() -- Only allow Integers in a Text Box
    '''% NOTE		:	System Utility Function
    '''% INPUT		:	tbox as ref TEXTBOX
    '''% 	        :   ch as CHAR
    '''% OUTPUT	:	BOOLEAN (True rejects the character)
    '''%========================================================= 
    Friend Function ET_CheckInteger(ByRef tBox As TextBox, _
                                        ByVal ch As Char) As Boolean

        ' The separator and the minus sign fall into the second branch and are rejected, so only
        ' digits and control keys get through.
        Dim sRegionName As String
        Dim cRegionSep As Char
        Dim ci As Globalization.CultureInfo = CultureInfo.CurrentCulture
        sRegionName = ci.DisplayName
        cRegionSep = ci.NumberFormat.NumberDecimalSeparator.Chars(0)

        'check input to ensure only numbers.
        If IsNumeric(ch) And ch <> "-" Then
            ' don't allow the user to enter an invalid number format
            ET_CheckInteger = Not IsNumeric(tBox.Text & ch)
        ElseIf Not Char.IsControl(ch) Then
            ' don't allow other data
            ET_CheckInteger = True
        End If
    End Function

#End Region

#Region "Check Input does not have illegal characters"

    '''%=========================================================
    '''% FUNCTION	:	ET_CheckFieldName() -- Only allow Valid Letters in a Text Box
    '''% NOTE		:	System Utility Function
    '''% INPUT		:	tbox as ref TEXTBOX
    '''% 	        :   ch as CHAR
    '''% OUTPUT	:	BOOLEAN (True rejects the character)
    '''%========================================================= 
    Friend Function ET_CheckFieldName(ByRef tBox As TextBox, ByVal ch As Char) As Boolean

        ' Listed symbols and spaces are rejected. Letters, digits, underscore and any other
        ' non-control character are accepted, and control keys leave the default False.
        Dim sSpecials As String = "~`!@#$%^&*)(-+={}[]|\:;'<>?/.,"

        'check input to ensure only letters
        If InStr(sSpecials, ch) > 0 Or Len(Trim(ch)) = 0 Then
            ' invalid characters "Blank Space not allowed / - . "
            ET_CheckFieldName = True
        ElseIf Not Char.IsControl(ch) Then
            ET_CheckFieldName = False
        End If

    End Function

#End Region

#Region "Check Real Number field type when adding values on form"

    '''%=========================================================
    '''% FUNCTION	:	ET_CheckReal() -- Only allow Valid Reals in a Text Box
    '''% NOTE		:	System Utility Function
    '''% INPUT		:	tbox as ref TEXTBOX
    '''% 	        :   ch as CHAR
    '''% OUTPUT	:	BOOLEAN (True rejects the character)
    '''%========================================================= 
    Friend Function ET_CheckReal(ByRef tBox As TextBox, ByVal ch As Char) As Boolean

        Dim sRegionName As String
        Dim cRegionSep As Char
        Dim ci As Globalization.CultureInfo = CultureInfo.CurrentCulture
        sRegionName = ci.DisplayName
        cRegionSep = ci.NumberFormat.NumberDecimalSeparator.Chars(0)
        ET_CheckReal = False

        'check input to ensure only numbers
        If IsNumeric(ch) And ch <> "-" Then
            ' don't allow the user to enter an invalid number format
            ET_CheckReal = Not IsNumeric(tBox.Text & ch)

        ElseIf ch = cRegionSep Then
            If Not (tBox.SelectedText = cRegionSep _
                Or IsNumeric(tBox.Text & ch)) Then
                ET_CheckReal = True
            End If
        ElseIf ch = "-" Then
            ' A minus is rejected unless the caret is at the start and the text does not already
            ' begin with one.
            If tBox.SelectionStart <> 0 Or Left(tBox.Text, 1) = "-" Then
                'Only allow a single negative sign in the first position.
                ET_CheckReal = True
            End If
        ElseIf Not Char.IsControl(ch) Then
            ' don't allow other data
            ET_CheckReal = True
        End If
    End Function

#End Region

#Region "Get Regional Decimal Symbol"

    '''%=========================================================
    '''% FUNCTION	:	ET_GetDecimalSign() -- Decimal is a period in US English, but a comma in other languages. GET THE CORRECT DECIMAL SEPARATOR!
    '''% NOTE		:	System Utility Function
    '''% INPUT		:	NONE
    '''% OUTPUT	:	STRING
    '''%========================================================= 
    Friend Function ET_GetDecimalSign() As String

        Dim sRegionName As String
        Dim cRegionSep As Char
        Dim ci As Globalization.CultureInfo = CultureInfo.CurrentCulture
        sRegionName = ci.DisplayName

        ' Only the first character of the culture's decimal separator is returned.
        cRegionSep = ci.NumberFormat.NumberDecimalSeparator.Chars(0)

        ET_GetDecimalSign = cRegionSep

    End Function

#End Region

#Region "Release Object Handle"

    '''%=========================================================
    '''% FUNCTION	:	ET_ReleaseObject() -- Release the handle to COM object
    '''% NOTE		:	System Utility Function
    '''% INPUT		:	o as ref OBJECT
    '''% OUTPUT	:	NONE
    '''%========================================================= 
    Friend Sub ET_ReleaseObject(ByRef o As Object)
        Try
            ' Exceptions are swallowed, such as when o is Nothing or not a COM object. The
            ' caller's reference is left pointing at the released wrapper, and using it afterwards
            ' throws.
            Runtime.InteropServices.Marshal.ReleaseComObject(o)
        Catch
        End Try
    End Sub

#End Region

#Region "Check Object Instance for Z and M"

    '''%=========================================================
    '''% FUNCTION	:	ET_FCHasZ() -- Check if supplied feature class has Z
    '''% NOTE		:	System Utility Function
    '''% INPUT		:	pFeatureClass as IFeatureClass
    '''% OUTPUT	:	BOOLEAN
    '''%========================================================= 
    Friend Function ET_FCHasZ(ByVal pFeatureClass As IFeatureClass) As Boolean
        Try
            Dim gDef As IGeometryDef
            Dim gField As IField
            Dim iField As Integer
            Dim gFields As IFields
            Dim sName As String
            sName = pFeatureClass.ShapeFieldName
            gFields = pFeatureClass.Fields
            ' The geometry definition is read from the shape field. Any failure along the way
            ' returns False.
            iField = gFields.FindField(sName)
            gField = gFields.Field(iField)
            gDef = gField.GeometryDef
            If gDef.HasZ Then
                ET_FCHasZ = True
            Else
                ET_FCHasZ = False
            End If

        Catch

            ET_FCHasZ = False

        Finally
        End Try
    End Function

    '''%=========================================================
    '''% FUNCTION	:	ET_FCHasM() -- Check if supplied feature class has M
    '''% NOTE		:	System Utility Function
    '''% INPUT		:	pFeatureClass as IFeatureClass
    '''% OUTPUT	:	BOOLEAN
    '''%========================================================= 
    Friend Function ET_FCHasM(ByVal pFeatureClass As IFeatureClass) As Boolean
        Try
            Dim gDef As IGeometryDef
            Dim gField As IField
            Dim iField As Integer
            Dim gFields As IFields
            Dim sName As String
            sName = pFeatureClass.ShapeFieldName
            gFields = pFeatureClass.Fields
            ' As in ET_FCHasZ, any failure returns False.
            iField = gFields.FindField(sName)
            gField = gFields.Field(iField)
            gDef = gField.GeometryDef
            If gDef.HasM Then
                ET_FCHasM = True
            Else
                ET_FCHasM = False
            End If

        Catch

            ET_FCHasM = False

        Finally
        End Try
    End Function

#End Region

#Region "Trim Unwanted String Chars"

    '''%=========================================================
    '''% FUNCTION	:	ET_CleanString() -- Remove Quotes and Tabs from the ends of a String
    '''% NOTE		:	System Utility Function
    '''% INPUT		:	sIn as STRING
    '''% OUTPUT	:	STRING
    '''%========================================================= 
    Friend Function ET_CleanString(ByVal sIn As String) As String
        'removes extra control characters in input string

        Dim sIn2 As String = Trim(sIn)

        Try
            ' Quotes are stripped before tabs. A quote behind a leading tab survives: Chr(9) &
            ' Chr(34) & "abc" & Chr(34) ends as Chr(34) & "abc" & Chr(34).
            Do While Left(sIn2, 1) = Chr(34)         '  quotes
                ' The character is overwritten with a space so that the following Trim removes it
                ' together with any spaces it exposes.
                Mid(sIn2, 1, 1) = " "
                sIn2 = Trim(sIn2)
            Loop

            Do While Right(sIn2, 1) = Chr(34)        ' quotes
                Mid(sIn2, Len(sIn2), 1) = " "
                sIn2 = Trim(sIn2)
            Loop

            Do While Left(sIn2, 1) = Chr(9)         ' tabs
                Mid(sIn2, 1, 1) = " "
                sIn2 = Trim(sIn2)
            Loop

            Do While Right(sIn2, 1) = Chr(9)        ' tabs
                Mid(sIn2, Len(sIn2), 1) = " "
                sIn2 = Trim(sIn2)
            Loop

            ET_CleanString = sIn2

        Catch

            ET_CleanString = sIn2

        End Try

    End Function

#End Region

#Region "Get Coordinate System Transformation/Datum/Geoid Conversions"

    '''%=========================================================
    '''% FUNCTION	:	ET_GetTransformations() -- Finds a predefined geographic transformation between the two coordinate systems
    '''% NOTE		:	System Utility Function
    '''% INPUT		:	pInSref as ISPATIALREFERENCE2
    '''%               pOutSref as ISPATIALREFERENCE2
    '''%				iDIRECTION as INTEGER
    '''% OUTPUT	:	IGEOTRANSFORMATION
    '''%========================================================= 
    Friend Function ET_GetTransformations(ByVal pInSref As ISpatialReference2, ByVal pOutSref As ISpatialReference2, ByRef iDirection As Integer) As IGeoTransformation

        Dim pSRefEnv As ISpatialReferenceFactory2
        Dim pGCS1 As IGeographicCoordinateSystem = Nothing
        Dim pPCS1 As IProjectedCoordinateSystem
        Dim pGCS2 As IGeographicCoordinateSystem = Nothing
        Dim pPCS2 As IProjectedCoordinateSystem
        Dim dofrom As ISpatialReference = Nothing
        Dim doto As ISpatialReference = Nothing

        Dim pt As IGeoTransformation
        Dim psSet As ISet

        Dim pTp As IGeoTransformation = Nothing

        Try

            ' A reference that is neither geographic nor projected leaves its GCS as Nothing. The
            ' name test below then throws, and the Catch returns Nothing.
            If TypeOf pInSref Is IGeographicCoordinateSystem Then
                pGCS1 = pInSref
            ElseIf TypeOf pInSref Is IProjectedCoordinateSystem Then
                pPCS1 = pInSref
                pGCS1 = pPCS1.GeographicCoordinateSystem
            End If

            If TypeOf pOutSref Is IGeographicCoordinateSystem Then
                pGCS2 = pOutSref
            ElseIf TypeOf pOutSref Is IProjectedCoordinateSystem Then
                pPCS2 = pOutSref
                pGCS2 = pPCS2.GeographicCoordinateSystem
            End If

            pSRefEnv = New SpatialReferenceEnvironment

            psSet = pSRefEnv.CreatePredefinedGeographicTransformations

            psSet.Reset()

            pt = psSet.Next

            ' Every predefined transformation is scanned without stopping early. When several
            ' match, the last one in the set is returned. Nothing is returned when none match.
            Do Until pt Is Nothing

                pt.GetSpatialReferences(dofrom, doto)

                ' Matching is by geographic coordinate system name. Direction 1 means the
                ' transformation runs from the output GCS to the input GCS, and 0 the reverse.
                If dofrom.Name = pGCS2.Name And doto.Name = pGCS1.Name Then
                    pTp = pt
                    iDirection = 1
                End If

                If doto.Name = pGCS2.Name And dofrom.Name = pGCS1.Name Then
                    pTp = pt
                    iDirection = 0
                End If

                pt = psSet.Next()

            Loop

            ET_GetTransformations = pTp

        Catch

            ET_GetTransformations = Nothing

        End Try

    End Function

#End Region

#Region "GetDefaultBrowser"

    Friend Function GetDefaultBrowser() As String

        ' Get the executable path of the default browser.
        Dim defaultBrowser As String = String.Empty
        Dim browserLookupKey As Microsoft.Win32.RegistryKey = Nothing
        Dim quote As String = Chr(34)  ' set quotes
        ' There is no Catch: a missing key or value throws to the caller, and Finally only closes
        ' the key.
        Try
            'Get the key address in the registry that contains the command value for opening the http protocol.
            browserLookupKey =
                My.Computer.Registry.ClassesRoot.OpenSubKey(
                "HTTP\shell\open\command", False)

            ' Note that the <APPLICATION> value is set to a string contained within quotes (").
            ' so this command will also remove the opening quotation.
            defaultBrowser =
                browserLookupKey.GetValue(
                Nothing).ToString.ToLower.Replace(quote, "")

            'If additional parameters are passed to the browser executable, they will appear after ".exe".
            If Not defaultBrowser.EndsWith("exe") Then
                ' Arguments after the executable are cut off at the last ".exe". A command of
                ' "c:\dir\app.exe" -url "%1" becomes c:\dir\app.exe after lowercasing and quote
                ' removal.
                defaultBrowser =
                    defaultBrowser.Substring(
                    0, defaultBrowser.LastIndexOf(".exe") + 4)
            End If

        Finally
            If Not (browserLookupKey Is Nothing) Then _
            browserLookupKey.Close()
        End Try

        Return defaultBrowser

    End Function


#End Region

#Region "Open Email Function"

    Friend Function OpenEmail(ByVal EmailAddress As String, Optional ByVal Subject As String = "", Optional ByVal Body As String = "") As Boolean


        Dim Success As Boolean = True
        Dim EmailURL As String = EmailAddress

        ' See if this is in a proper EMail Format
        If (LCase(Left(EmailURL, 7)) <> "mailto:") Then
            EmailURL = "mailto:" & EmailURL
        End If

        ' Build in Subject if there is one
        If (Subject <> "") Then
            ' The first parameter is joined with "?" and the second with "&". For "x", "Hi",
            ' "Text" the result is mailto:x?subject=Hi&body=Text.
            EmailURL = EmailURL & "?subject=" & Uri.EscapeDataString(Subject)
        End If

        ' Build in Body if there is one
        If (Body <> "") Then
            If (Subject <> "") Then
                EmailURL = EmailURL & "&body=" & Uri.EscapeDataString(Body)
            Else
                EmailURL = EmailURL & "?body=" & Uri.EscapeDataString(Body)
            End If
        End If

        ' Process.Start hands the mailto: URL to the shell's registered mail handler. False is
        ' returned only when Start throws.
        Try
            ' Open up Mail Window.  The users Default Mail Account for the System should pop up.
            System.Diagnostics.Process.Start(EmailURL)
        Catch
            Success = False
        End Try

        Return Success
        
    End Function

#End Region

#Region "Check if Point has NaN Z"

    Friend Function IsZQNaN(ByVal pP As IPoint) As Boolean
        Try
            If Double.IsNaN(pP.Z) Then
                Return True
            Else
                Return False
            End If
        Catch
            ' Any failure reading Z, including a Nothing point, is reported as NaN.
            Return True
        End Try
    End Function

#End Region

#Region "Get Feature class Precision based on Fuzzy Tolerance"

    Friend Function ET_GetPrecisionFromFuzzy(ByVal dFuzzy As Double) As Integer

        Try
            Dim iLength As Integer
            Dim iLeftLen As Integer
            Dim iDecLen As Integer


            Dim sDec As String = ET_GetDecimalSign()
            ' FormatNumber with 20 decimals, trimmed of trailing zeros, gives the digit string to
            ' measure, e.g. 0.0005 becomes "0.0005" (separator per current culture). A fuzzy of 0
            ' becomes "0." and its empty fraction leads to the minimum of 5.
            Dim sValue As String = ET_TrimRightZeroes(FormatNumber(dFuzzy, 20))

            Dim sDecimals As String
            Dim sWholeNumbers As String
            Dim sTrimmed As String

            ' sDecimals receives the digits before the separator and sWholeNumbers those after it.
            ' With no separator the whole string is treated as the integer part and "0" as the
            ' fraction.
            If InStr(1, sValue, sDec) = 0 Then
                sDecimals = sValue
                sWholeNumbers = "0"
            Else
                sDecimals = Split(sValue, sDec)(0)
                sWholeNumbers = Split(sValue, sDec)(1)
            End If

            ' A nonzero integer part gives 4, which the clamp below raises to 5. Otherwise the
            ' result is the count of leading zeros in the fraction plus 3. For "0005" that is 4 -
            ' 1 = 3, so 6.
            If Len(sDecimals) > 0 Then
                If CLng(sDecimals) <> 0 Then
                    iLength = 4
                Else
                    iLeftLen = Len(sWholeNumbers)
                    sTrimmed = ET_BasicTrim(sWholeNumbers, "0")
                    iDecLen = Len(sTrimmed)
                    iLength = iLeftLen - iDecLen
                    iLength = iLength + 3
                End If
            Else
                iLeftLen = Len(sWholeNumbers)
                sTrimmed = ET_BasicTrim(sWholeNumbers, "0")
                iDecLen = Len(sTrimmed)
                iLength = iLeftLen - iDecLen
                iLength = iLength + 3
            End If

            ' The result is never below 5. A failure in parsing also yields 5.
            If iLength <= 5 Then
                iLength = 5
            End If

            ET_GetPrecisionFromFuzzy = iLength

        Catch

            ET_GetPrecisionFromFuzzy = 5

        End Try

    End Function

#End Region

#Region "Trim Excess Zeroes from a Real Number String"

    ''' <summary>
    ''' Trailing "0" characters are removed until another character is met. Callers pass a string
    ''' with a decimal separator; without one, integer zeros are stripped too ("100" becomes "1").
    ''' An all-zero string becomes empty.
    ''' </summary>
    Friend Function ET_TrimRightZeroes(ByVal sString As String) As String
        Dim sTemp As String
        Dim sTest As String

        sTemp = sString
        sTest = Right(sTemp, 1)

        If sTest = "0" Then
            Do While sTest = "0"
                sTemp = Left(sTemp, Len(sTemp) - 1)
                sTest = Right(sTemp, 1)
            Loop
        End If

        ET_TrimRightZeroes = Trim(sTemp)
    End Function

#End Region

#Region "Trim a Character from both ends of each word"

    ''' <summary>
    ''' Each space-separated word has c stripped from both ends while inner occurrences stay. "0005"
    ''' becomes "5" and "05050" becomes "505". Words are rejoined with single spaces.
    ''' </summary>
    Friend Function ET_BasicTrim(ByVal sString As String, ByVal c As String) As String
        Dim i As Integer
        Dim sWords() As String = Split(sString, " ")
        Dim sResult As String = ""
        Dim sWord As String

        For i = 0 To UBound(sWords)
            sWord = Trim(Replace(sWords(i), c, " "))
            sWord = Replace(sWord, " ", c)
            sResult = sResult & " " & sWord
        Next

        Return Trim(sResult)
    End Function

#End Region

#Region "Get a Small Number from a Precision"

    Friend Function ET_GetLittleNumber(ByVal iPrec As Integer) As Double
        Dim dValue As Double
        Dim i As Integer
        Dim sDec As String = ET_GetDecimalSign()
        ' The number is built as text with the culture's separator so that CDbl parses it under
        ' the same culture.
        Dim sNumber As String = "0" & sDec

        Try
            ' iPrec zeros follow the separator before the final 1, so the result is 10^-(iPrec+1):
            ' iPrec 3 gives 0.0001. iPrec of 0 or less gives 0.1.
            For i = 0 To iPrec - 1
                sNumber &= "0"
            Next

            sNumber &= "1"
            dValue = CDbl(sNumber)
            ET_GetLittleNumber = dValue

        Catch

            ET_GetLittleNumber = 0.00001

        End Try

    End Function

#End Region

#Region "Get String of versions for help"

    Friend Function ETO_GetVerString() As String
        Try
            Dim sAcknowledge As String = vbNewLine & "CYVOVO Toolbox for ArcGIS Desktop"

            sAcknowledge = sAcknowledge

            ETO_GetVerString = sAcknowledge

        Catch ex As Exception

            ETO_GetVerString = "Versions Unknown"

        End Try

    End Function

#End Region

#Region "Get Default Only INCREMENTAL Step Value based on Object Count"

    Friend Function ET_GetStep(ByVal lCount As Long) As Integer

        Dim lStep As Integer

        Try

            ' Each bound is inclusive: 100 gives 1, 2500 gives 100, 100001 gives 10000. Zero or
            ' negative counts give 1.
            If lCount <= 100 Then
                lStep = 1
            ElseIf lCount > 100 And lCount <= 1000 Then
                lStep = 10
            ElseIf lCount > 1000 And lCount <= 10000 Then
                lStep = 100
            ElseIf lCount > 10000 And lCount <= 100000 Then
                lStep = 1000
            ElseIf lCount > 100000 Then
                lStep = 10000
            End If

            ET_GetStep = lStep

        Catch

            ET_GetStep = 1

        End Try

    End Function

#End Region

#Region "Simple Compare two Spatial References for and equal match (PRJ)"

    Friend Function ET_CompareSrefs(ByVal pSref1 As ISpatialReference,
                                    ByVal pSref2 As ISpatialReference,
                                    ByRef bCanProject As Boolean) As Boolean
        Try

            Dim pSRefG1 As IGeographicCoordinateSystem2 = Nothing
            Dim pSRefG2 As IGeographicCoordinateSystem2 = Nothing
            Dim pSrefP1 As IProjectedCoordinateSystem = Nothing
            Dim pSrefP2 As IProjectedCoordinateSystem = Nothing
            Dim psRefType1 As String
            Dim psRefType2 As String
            Dim pProj1 As IProjection = Nothing
            Dim pProj2 As IProjection = Nothing

            Dim iTest As Long

            ' A missing spatial reference on either side counts as a match.
            If pSref2 Is Nothing Or pSref1 Is Nothing Then
                ET_CompareSrefs = True
                Exit Function
            End If

            iTest = 1
            ' bCanProject carries the datum comparison. The return value is decided by the checks
            ' below, which can overwrite the False set here.
            bCanProject = ET_CompareGCS(pSref1, pSref2)
            If bCanProject = False Then
                ET_CompareSrefs = False
            End If

            iTest = 11

            ' An unknown coordinate system on either side counts as a match. bCanProject has
            ' already been set from the datum test.
            If TypeOf pSref2 Is IUnknownCoordinateSystem Or TypeOf pSref1 Is IUnknownCoordinateSystem Then

                ET_CompareSrefs = True
                Exit Function

            End If

            iTest = 12
            ' Anything not geographic is cast as projected. A type that is neither throws and ends
            ' in the Catch, returning False.
            If TypeOf pSref1 Is IGeographicCoordinateSystem Then
                psRefType1 = "geo"
                pSRefG1 = pSref1

            Else
                psRefType1 = "proj"
                pSrefP1 = pSref1
                pProj1 = pSrefP1.Projection

            End If

            iTest = 13
            If TypeOf pSref2 Is IGeographicCoordinateSystem Then
                psRefType2 = "geo"
                pSRefG2 = pSref2
            Else
                psRefType2 = "proj"
                pSrefP2 = pSref2
                pProj2 = pSrefP2.Projection
            End If

            iTest = 14

            If psRefType1 <> psRefType2 Then
                ET_CompareSrefs = False
                Exit Function
            End If

            ' Geographic systems match only when factory code, prime meridian longitude and unit
            ' factory code are all equal.
            If psRefType1 = "geo" Then
                ' Geographic Data
                If pSRefG1.FactoryCode = pSRefG2.FactoryCode Then
                    If pSRefG1.PrimeMeridian.Longitude = pSRefG2.PrimeMeridian.Longitude Then
                        If pSRefG1.CoordinateUnit.FactoryCode = pSRefG2.CoordinateUnit.FactoryCode Then
                            ET_CompareSrefs = True
                            Exit Function
                        Else
                            ET_CompareSrefs = False
                            Exit Function
                        End If
                    Else
                        ET_CompareSrefs = False
                        Exit Function
                    End If
                Else
                    ET_CompareSrefs = False
                    Exit Function
                End If
            End If

            iTest = 15

            ' For projected systems only the projection factory code, central meridian, false
            ' easting and false northing are compared.
            If pProj1.FactoryCode = pProj2.FactoryCode Then
                ' Same projection
                If pSrefP1.CentralMeridian(True) = pSrefP2.CentralMeridian(True) _
                    And pSrefP1.FalseEasting = pSrefP2.FalseEasting _
                    And pSrefP1.FalseNorthing = pSrefP2.FalseNorthing Then
                    'same Datum, units, projection variables and EPSG CODES
                    ET_CompareSrefs = True
                Else
                    ET_CompareSrefs = False
                End If
            Else
                ET_CompareSrefs = False
            End If

        Catch

            ET_CompareSrefs = False

        Finally


        End Try

    End Function

#End Region

#Region "Get Aspect Code From String"

    Friend Function ET_GetAspectCode(ByVal dAsimuth As Double) As String

        ' -1 marks an undefined aspect. Each sector includes its upper bound, so 22.5 is N and
        ' 67.5 is NE.
        Try

            ' This function returns the aspect code

            If dAsimuth = -1 Then
                ET_GetAspectCode = "U"
                Exit Function
            End If

            ' Any value above 337.5, including values beyond 360, is N.
            If dAsimuth > 337.5 Then
                ET_GetAspectCode = "N"
                Exit Function
            End If

            If dAsimuth >= 0 And dAsimuth <= 22.5 Then
                ET_GetAspectCode = "N"
                Exit Function
            End If

            If dAsimuth > 22.5 And dAsimuth <= 67.5 Then
                ET_GetAspectCode = "NE"
                Exit Function
            End If

            If dAsimuth > 67.5 And dAsimuth <= 112.5 Then
                ET_GetAspectCode = "E"
                Exit Function
            End If

            If dAsimuth > 112.5 And dAsimuth <= 157.5 Then
                ET_GetAspectCode = "SE"
                Exit Function
            End If

            If dAsimuth > 157.5 And dAsimuth <= 202.5 Then
                ET_GetAspectCode = "S"
                Exit Function
            End If

            If dAsimuth > 202.5 And dAsimuth <= 247.5 Then
                ET_GetAspectCode = "SW"
                Exit Function
            End If

            If dAsimuth > 247.5 And dAsimuth <= 292.5 Then
                ET_GetAspectCode = "W"
                Exit Function
            End If

            If dAsimuth > 292.5 And dAsimuth <= 337.5 Then
                ET_GetAspectCode = "NW"
                Exit Function
            End If

            ' Negative values other than -1, and NaN, match no sector and return an empty string.
            ET_GetAspectCode = String.Empty

        Catch ex As Exception

            ET_GetAspectCode = String.Empty

        End Try

    End Function

#End Region

#Region "Get the ESRI Product value that is being initialized for usage"

    Friend Function ET_GetEsriProduct() As Long
        Try
            Dim esriLevel As Integer

            Dim pAoInitialize As IAoInitialize = New AoInitializeClass
            Dim pLic As ILicenseInformation = pAoInitialize
            ' The initialized product code is returned as a number. 0 means the query failed.
            esriLevel = pAoInitialize.InitializedProduct()
            ET_GetEsriProduct = esriLevel

        Catch

            ET_GetEsriProduct = 0

        End Try

    End Function

#End Region

#Region "Allow Multithreaded background progessing based on ArcGIS Version"

    Friend Function ET_AllowBackground() As Boolean

        Try

            Dim sVersion As String = ET_GetArcGISVersion()
            Dim sArcVersion As String = Left(sVersion, 4)

            ' Only the first four characters of the version are compared. Any other version, or an
            ' empty string when the value is missing, allows background processing.
            If sArcVersion = "10.1" Or
                sArcVersion = "10.2" Or sArcVersion = "10.3" Or
                sArcVersion = "10.4" Or sArcVersion = "10.5" Then


                Dim bITmp As Boolean = False
                ' IsWow64Process reports True for a 32-bit process on 64-bit Windows. For the
                ' listed versions, background processing is refused in that case.
                IsWow64Process(System.Diagnostics.Process.GetCurrentProcess().Handle, bITmp)
                If bITmp = True Then

                    ET_AllowBackground = False
                Else

                    ET_AllowBackground = True
                End If


            Else

                ET_AllowBackground = True

            End If

        Catch

            ET_AllowBackground = False

        End Try

    End Function


#End Region

End Module
