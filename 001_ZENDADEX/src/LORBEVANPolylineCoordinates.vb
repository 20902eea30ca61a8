' Defines a geoprocessing tool that takes a polyline feature layer and a relative position along
' each line, and passes them with unit, precision and direction options to ET_PolylineCoordinates.
' ParameterInfo declares six parameters in a fixed order, and Validate and Execute read them
' purely by index 0 to 5, so any reordering must be made in all three places. Validate runs the
' framework's internal checks, then adds X/Y, Lon/Lat or DMS fields to a copy of the input's table
' description so the derived output parameter shows the new fields before the tool runs. Execute
' unpacks each value, fills defaults for blank optional inputs and reports failures through the
' message list. The fields pArray, pGPValue and pGPUtilities are shared by both methods.
Imports System.Environment
Imports System.Data.OleDb
Imports ESRI.ArcGIS.ArcMapUI
Imports ESRI.ArcGIS.ArcCatalogUI
Imports ESRI.ArcGIS.Framework
Imports ESRI.ArcGIS.ADF
Imports ESRI.ArcGIS.DataSourcesFile
Imports ESRI.ArcGIS.esriSystem
Imports ESRI.ArcGIS.Geodatabase
Imports ESRI.ArcGIS.Geometry
Imports ESRI.ArcGIS.Carto
Imports ESRI.ArcGIS.DataSourcesGDB
Imports ESRI.ArcGIS.Geoprocessing
Imports ESRI.ArcGIS.CatalogUI
Imports System.Runtime.InteropServices
Imports System.Windows.Forms


''' <summary>
''' ComVisible with a fixed Guid lets ArcGIS create the tool through COM, and
''' ClassInterfaceType.None exposes only the implemented interfaces rather than an automatic class
''' interface.
''' </summary>
<ComVisible(True), _
Guid("9CB05DDA-7732-48f3-9DAE-DDCCC41D87BA"), ClassInterface(ClassInterfaceType.None)> _
Public Class LORBEVANPolylineCoordinates
    Implements IGPFunction, IGPToolBackground


#Region "Class data"
    ''' <summary>
    ''' Scratch holder reused for whichever parameter value is being read; each step overwrites it,
    ''' so it carries no meaning between calls.
    ''' </summary>
    Private pGPValue As ESRI.ArcGIS.Geodatabase.IGPValue
    ''' <summary>
    ''' Holds parameter definitions when filled lazily by Validate, but Execute overwrites it with
    ''' the passed values, so a later Validate reuses those values as its definitions.
    ''' </summary>
    Private pArray As ESRI.ArcGIS.esriSystem.IArray
    ''' <summary>
    ''' One utilities instance is shared for internal validation, unpacking variables, decoding
    ''' layers and tables, and packing the derived output.
    ''' </summary>
    Private pGPUtilities As ESRI.ArcGIS.Geoprocessing.GPUtilities = New ESRI.ArcGIS.Geoprocessing.GPUtilitiesClass
#End Region

    ' A function that returns whether or not a tool can run in the background.
    Public Property CanRunInBackground() As Boolean Implements ESRI.ArcGIS.Geoprocessing.IGPToolBackground.CanRunInBackground
        Get
            ' Decided by the shared ET_AllowBackground helper; the setter ignores its value, so
            ' callers cannot change the answer.
            Return ET_AllowBackground()
        End Get
        Set(ByVal Value As Boolean)
            'not implemented
        End Set
    End Property

#Region "IGPFunction Members"
    Private ReadOnly Property DisplayName() As String Implements ESRI.ArcGIS.Geoprocessing.IGPFunction.DisplayName
        Get
            Return "Polyline Coordinates" 'localizable text
        End Get
    End Property

    Private ReadOnly Property FullName() As ESRI.ArcGIS.esriSystem.IName Implements ESRI.ArcGIS.Geoprocessing.IGPFunction.FullName
        Get
            ' The name object is built by the shared LORBEVANUtils factory, selected by the index
            ' 44.
            Return CType(LORBEVANUtils.CreateFunctionNames(44), IName)
        End Get
    End Property

    Private ReadOnly Property HelpContext() As Integer Implements ESRI.ArcGIS.Geoprocessing.IGPFunction.HelpContext
        Get
            Return 1143
        End Get
    End Property

    Private ReadOnly Property HelpFile() As String Implements ESRI.ArcGIS.Geoprocessing.IGPFunction.HelpFile
        Get
            ' The help file is expected in the same folder as the running application.
            Return My.Application.Info.DirectoryPath + "\ETGeoWizards.chm"
        End Get
    End Property

    Private ReadOnly Property MetadataFile() As String Implements ESRI.ArcGIS.Geoprocessing.IGPFunction.MetadataFile
        Get
            Return "LORBEVANPolylineCoordinates.xml"
        End Get
    End Property

    Private ReadOnly Property Name() As String Implements ESRI.ArcGIS.Geoprocessing.IGPFunction.Name
        Get
            Return "LORBEVANPolylineCoordinates"
        End Get
    End Property

    Private ReadOnly Property DialogCLSID() As ESRI.ArcGIS.esriSystem.UID Implements ESRI.ArcGIS.Geoprocessing.IGPFunction.DialogCLSID
        Get
            ' Returning Nothing supplies no custom dialog class for the tool.
            Return Nothing
        End Get
    End Property

    Private Function GetRenderer(ByVal pParam As ESRI.ArcGIS.Geoprocessing.IGPParameter) As Object Implements ESRI.ArcGIS.Geoprocessing.IGPFunction.GetRenderer
        Return Nothing
    End Function

    Private Function IsLicensed() As Boolean Implements ESRI.ArcGIS.Geoprocessing.IGPFunction.IsLicensed
        ' No license check is made; the tool reports itself as available in every case.
        Return True
    End Function

    ''' <summary>
    ''' Builds a new array on each call, in the order input_dataset, point_position, output_units,
    ''' precision, use_direction, out_feature_class; Validate and Execute depend on these positions.
    ''' Any exception yields Nothing.
    ''' </summary>
    Private ReadOnly Property ParameterInfo() As ESRI.ArcGIS.esriSystem.IArray Implements ESRI.ArcGIS.Geoprocessing.IGPFunction.ParameterInfo
        Get 'Function arguments

            Try
                Dim pParamArr As IArray = New ArrayClass

                Dim pParamGP As IGPParameterEdit = New GPParameterClass
                Dim pParamDomain As IGPFeatureClassDomain
                pParamDomain = New GPFeatureClassDomainClass
                ' Restricts the input layer to polyline geometry.
                pParamDomain.AddType(esriGeometryType.esriGeometryPolyline)

                pParamGP.DataType = New GPFeatureLayerType
                pParamGP.Domain = CType(pParamDomain, IGPDomain)
                pParamGP.Value = New GPFeatureLayer
                pParamGP.Direction = esriGPParameterDirection.esriGPParameterDirectionInput
                pParamGP.DisplayName = "Input Dataset" 'in full ArcGIS GUI display names are localizable
                pParamGP.Name = "input_dataset"
                pParamGP.Enabled = True
                pParamGP.ParameterType = esriGPParameterType.esriGPParameterTypeRequired
                pParamArr.Add(pParamGP)

                pParamGP = New GPParameterClass

                pParamGP.DataType = New GPDoubleType
                pParamGP.Value = New GPDouble
                pParamGP.Direction = esriGPParameterDirection.esriGPParameterDirectionInput
                pParamGP.DisplayName = "Point position (0 - Start point, 0.5 - Middle point, 1 - End point" 'in full ArcGIS GUI display names are localizable
                pParamGP.Enabled = True
                pParamGP.Name = "point_position"
                pParamGP.ParameterType = esriGPParameterType.esriGPParameterTypeRequired
                Dim pParamDomain1 As IGPNumericDomain
                pParamDomain1 = New GPNumericDomainClass
                pParamDomain1.AllowEmpty = False
                pParamDomain1.LowLimit = 0
                pParamDomain1.LowLimitInclusive = True
                ' The inclusive high limit of 1, with the inclusive low limit of 0, accepts both
                ' the start point (0) and end point (1).
                pParamDomain1.SetHighLimit(True, 1)
                pParamGP.Domain = CType(pParamDomain1, IGPDomain)
                pParamArr.Add(pParamGP)

                pParamGP = New GPParameterClass()
                pParamGP.DataType = New GPStringType
                pParamGP.Value = New GPString
                pParamGP.Direction = esriGPParameterDirection.esriGPParameterDirectionInput
                pParamGP.DisplayName = "Output units" 'in full ArcGIS GUI display names are localizable
                pParamGP.Enabled = True
                pParamGP.Name = "output_units"
                pParamGP.ParameterType = esriGPParameterType.esriGPParameterTypeOptional
                ' Declares that output_units depends on input_dataset.
                pParamGP.AddDependency("input_dataset")

                Dim pCodedValueDomain As IGPCodedValueDomain
                pCodedValueDomain = New GPCodedValueDomainClass
                pCodedValueDomain.AddStringCode("Dataset Units", "Dataset Units")
                pCodedValueDomain.AddStringCode("Decimal Degrees", "Decimal Degrees")
                pCodedValueDomain.AddStringCode("Degrees Minutes Seconds", "Degrees Minutes Seconds")
                ' The empty code lets the optional unit be left blank; both Validate and Execute
                ' treat a blank unit as Dataset Units.
                pCodedValueDomain.AddStringCode("", "")
                pParamGP.Domain = CType(pCodedValueDomain, IGPDomain)
                pParamArr.Add(pParamGP)

                pParamGP = New GPParameterClass()
                ' Precision is stored as a double in the range 0 to 8; Execute converts it with
                ' CInt and uses 2 when blank.
                pParamGP.DataType = New GPDoubleType
                pParamGP.Value = New GPDouble
                pParamGP.Direction = esriGPParameterDirection.esriGPParameterDirectionInput
                pParamGP.DisplayName = "Precision (0..8) - places after the decimal point" 'in full ArcGIS GUI display names are localizable
                pParamGP.Enabled = True
                pParamGP.Name = "precision"
                pParamGP.ParameterType = esriGPParameterType.esriGPParameterTypeOptional

                Dim pParamDomain2 As IGPNumericDomain
                pParamDomain2 = New GPNumericDomainClass
                pParamDomain2.AllowEmpty = False
                pParamDomain2.LowLimit = 0
                pParamDomain2.LowLimitInclusive = True
                pParamDomain2.SetHighLimit(True, 8)
                pParamGP.Domain = CType(pParamDomain2, IGPDomain)
                pParamArr.Add(pParamGP)

                pParamGP = New GPParameterClass()
                ' Execute reads this value by casting it to IGPBoolean.
                pParamGP.DataType = New GPBooleanType
                pParamGP.Value = New GPBoolean
                pParamGP.Direction = esriGPParameterDirection.esriGPParameterDirectionInput
                pParamGP.DisplayName = "Use direction for coordinates in Degrees Minutes Seconds" 'in full ArcGIS GUI display names are localizable
                pParamGP.Enabled = True
                pParamGP.Name = "use_direction"
                pParamGP.ParameterType = esriGPParameterType.esriGPParameterTypeOptional
                pParamArr.Add(pParamGP)

                pParamGP = New GPParameterClass()
                pParamGP.DataType = New GPFeatureLayerType
                pParamGP.Value = New GPFeatureLayer
                pParamGP.Direction = esriGPParameterDirection.esriGPParameterDirectionOutput
                pParamGP.DisplayName = "Output Feature Class" 'in full ArcGIS GUI display names are localizable
                pParamGP.Enabled = True
                pParamGP.Name = "out_feature_class"
                ' Derived, so the user does not enter it; Validate packs the extended table
                ' description into this parameter at index 5.
                pParamGP.ParameterType = esriGPParameterType.esriGPParameterTypeDerived
                pParamArr.Add(pParamGP)

                Return pParamArr
            Catch
                ' If this returns Nothing, Validate fails at pArray.Count and reports the
                ' exception through its catch block.
                Return Nothing
            End Try

        End Get
    End Property

    ''' <summary>
    ''' Walks the parameters in index order because earlier steps feed later ones: index 0 stores
    ''' the input value and index 1 builds the field-name suffix, both consumed at index 2 to extend
    ''' the output schema.
    ''' </summary>
    Private Function Validate(ByVal paramvalues As ESRI.ArcGIS.esriSystem.IArray, ByVal updateValues As Boolean, ByVal envMgr As ESRI.ArcGIS.Geoprocessing.IGPEnvironmentManager) As ESRI.ArcGIS.Geodatabase.IGPMessages Implements ESRI.ArcGIS.Geoprocessing.IGPFunction.Validate
        Dim pGPMessages As IGPMessages = New GPMessages
        Dim i As Integer
        Dim pCoordinateGPValue As IGPValue = Nothing
        Dim pParameter As IGPParameter
        Dim pCoordinateParameter As IGPParameter
        Dim pDETbl As IDETable
        Dim strSuffix As String = String.Empty
        Dim pClone As IClone = Nothing
        Dim pTblGPValue As IGPValue = Nothing
        Dim pTbl As IDETable = Nothing
        Dim pMsg As IGPMessage

        Try
            'Check if parameter info is filled
            If pArray Is Nothing Then
                ' Filled lazily, so the definitions are only built when Validate runs before
                ' Execute has replaced pArray.
                pArray = Me.ParameterInfo
            End If

            'Internal Validation - will check datatypes and cardinality
            pGPMessages = CType(pGPUtilities, ESRI.ArcGIS.Geoprocessing.IGPUtilities).InternalValidate(pArray, paramvalues, updateValues, True, envMgr)

            'CodeDomain Case Updating
            For i = 0 To pArray.Count - 1
                'All parameters should be set (passed the internal validation) at this point
                Dim pGPParam As ESRI.ArcGIS.Geoprocessing.IGPParameter = CType(pArray.Element(i), ESRI.ArcGIS.Geoprocessing.IGPParameter)
                Dim pValueGPParameter As ESRI.ArcGIS.Geoprocessing.IGPParameter = CType(paramvalues.Element(i), ESRI.ArcGIS.Geoprocessing.IGPParameter)
                ' Unpacking resolves model variables to the actual value before it is tested.
                pGPValue = CType(pGPUtilities, ESRI.ArcGIS.Geoprocessing.IGPUtilities).UnpackGPValue(pValueGPParameter)
                pMsg = pGPMessages.GetMessage(i)

                'Check if input exist
                If i = 0 Then 'input dataset
                    If Not pGPValue.IsEmpty Then
                        If CType(pGPUtilities, ESRI.ArcGIS.Geoprocessing.IGPUtilities).Exists(pGPValue) Then
                            Dim sName As String = pGPValue.GetAsText
                            If sName.Contains("%") Then
                                sName = ET_Utils.ET_DecodeVars(sName)
                            End If
                        End If
                        ' Kept for the output_units step, which clones it to build the output
                        ' schema.
                        pCoordinateGPValue = pGPValue
                        pDETbl = CType(pGPUtilities, ESRI.ArcGIS.Geoprocessing.IGPUtilities).DecodeDETable(pCoordinateGPValue)
                    End If
                ElseIf i = 1 Then 'point_position
                    If Not pGPValue.IsEmpty Then
                        If pGPValue.GetAsText <> String.Empty Then
                            ' Suffix is the position as a whole percentage: 0.5 gives 50 and
                            ' "P_50", 1 gives "P_100"; Math.Round rounds halves to even, so 0.125
                            ' gives 12.5 and "P_12".
                            strSuffix = "P_" + CType(Math.Round(CDbl(pGPValue.GetAsText) * 100), String)
                        Else
                            strSuffix = String.Empty
                        End If
                    End If
                ElseIf i = 2 Then 'output_units
                    ' Fields are only added once both an input and a suffix exist; otherwise the
                    ' output parameter is left untouched.
                    If Not pCoordinateGPValue Is Nothing And strSuffix <> String.Empty Then
                        pClone = CType(pCoordinateGPValue, IClone)
                        ' Working on a clone leaves the input's own table description unchanged
                        ' while fields are added to the copy.
                        pTblGPValue = CType(pClone.Clone, IGPValue)
                        pTbl = CType(pGPUtilities, ESRI.ArcGIS.Geoprocessing.IGPUtilities).DecodeDETable(pTblGPValue)
                        Dim strUnit As String = pGPValue.GetAsText()
                        Dim pFlds As IFieldsEdit = CType(pTbl.Fields, IFieldsEdit)
                        Dim index As Integer

                        ' Dataset units, or a blank choice, produce double fields such as P_50_X
                        ' and P_50_Y.
                        If strUnit = "Dataset Units" Or strUnit = String.Empty Then
                            index = pFlds.FindField(strSuffix & "_X")
                            ' FindField returns -1 when absent; the check avoids adding a
                            ' duplicate field when Validate runs repeatedly or the input already
                            ' has the field.
                            If index = -1 Then
                                Dim pFld As IFieldEdit = New Field
                                pFld.Name = strSuffix + "_X"
                                pFld.Type = esriFieldType.esriFieldTypeDouble
                                pFlds.AddField(pFld)
                            End If
                            index = pFlds.FindField(strSuffix & "_Y")
                            If index = -1 Then
                                Dim pFld As IFieldEdit = New Field
                                pFld.Name = strSuffix + "_Y"
                                pFld.Type = esriFieldType.esriFieldTypeDouble
                                pFlds.AddField(pFld)
                            End If
                        ElseIf strUnit = "Decimal Degrees" Then
                            index = pFlds.FindField(strSuffix & "_Lon")
                            If index = -1 Then
                                Dim pFld As IFieldEdit = New Field
                                pFld.Name = strSuffix + "_Lon"
                                pFld.Type = esriFieldType.esriFieldTypeDouble
                                pFlds.AddField(pFld)
                            End If
                            index = pFlds.FindField(strSuffix & "_Lat")
                            If index = -1 Then
                                Dim pFld As IFieldEdit = New Field
                                pFld.Name = strSuffix + "_Lat"
                                pFld.Type = esriFieldType.esriFieldTypeDouble
                                pFlds.AddField(pFld)
                            End If
                        ElseIf strUnit = "Degrees Minutes Seconds" Then
                            index = pFlds.FindField(strSuffix & "_Lon_DMS")
                            If index = -1 Then
                                Dim pFld As IFieldEdit = New Field
                                pFld.Name = strSuffix + "_Lon_DMS"
                                pFld.Type = esriFieldType.esriFieldTypeString
                                pFlds.AddField(pFld)
                            End If
                            index = pFlds.FindField(strSuffix & "_Lat_DMS")
                            If index = -1 Then
                                Dim pFld As IFieldEdit = New Field
                                pFld.Name = strSuffix + "_Lat_DMS"
                                pFld.Type = esriFieldType.esriFieldTypeString
                                pFlds.AddField(pFld)
                            End If
                        End If

                        ' Index 5 is out_feature_class; packing the modified description into it
                        ' makes the added fields visible to the dialog and downstream tools.
                        pCoordinateParameter = CType(paramvalues.Element(5), IGPParameter)
                        ' Assigns the edited field collection back to the cloned table before
                        ' packing.
                        pTbl.Fields = pFlds
                        CType(pGPUtilities, ESRI.ArcGIS.Geoprocessing.IGPUtilities).PackGPValue(pTblGPValue, pCoordinateParameter)

                    End If
                ElseIf i = 3 Then 'precision

                ElseIf i = 4 Then 'use_direction

                ElseIf i = 5 Then 'output FC

                End If
            Next i

            'Return the messages
            Return pGPMessages
        Catch
            ' Any exception becomes a single error message with its description appended, and the
            ' messages gathered so far are still returned.
            pGPMessages.AddError(2, "EH " + Err.Description + " Validate")
            Return pGPMessages
        End Try
    End Function
    ''' <summary>
    ''' Reads the six parameters by position, unpacks each when it is a model variable, applies
    ''' defaults for blank optional values, and hands everything to ET_PolylineCoordinates.
    ''' </summary>
    Private Sub Execute(ByVal paramvalues As ESRI.ArcGIS.esriSystem.IArray, ByVal trackcancel As ESRI.ArcGIS.esriSystem.ITrackCancel, _
            ByVal envMgr As ESRI.ArcGIS.Geoprocessing.IGPEnvironmentManager, ByVal message As ESRI.ArcGIS.Geodatabase.IGPMessages) Implements ESRI.ArcGIS.Geoprocessing.IGPFunction.Execute
        Dim inputFeatureClass As IFeatureClass = Nothing
        Try
            ' Replaces the shared array with the runtime values; every read below uses these
            ' positions.
            pArray = paramvalues

            'check parameters
            Dim pGPParam As IGPParameter = CType(pArray.Element(0), IGPParameter)
            pGPValue = pGPParam.Value
            If TypeOf pGPValue Is IGPVariable Then
                pGPValue = CType(pGPUtilities, ESRI.ArcGIS.Geoprocessing.IGPUtilities).UnpackGPValue(pGPValue)
            End If
            Dim pQueryFilter As IQueryFilter = Nothing
            ' Resolves the layer value into its feature class, which is returned through the
            ' inputFeatureClass argument.
            CType(pGPUtilities, ESRI.ArcGIS.Geoprocessing.IGPUtilities).DecodeFeatureLayer(pGPValue, inputFeatureClass, pQueryFilter)

            pGPParam = CType(pArray.Element(1), IGPParameter)
            pGPValue = pGPParam.Value
            If TypeOf pGPValue Is IGPVariable Then
                pGPValue = CType(pGPUtilities, ESRI.ArcGIS.Geoprocessing.IGPUtilities).UnpackGPValue(pGPValue)
            End If

            Dim pointPosition As Double
            ' A blank position falls back to 0, the start point.
            If Len(pGPValue.GetAsText) = 0 Then
                pointPosition = 0
            Else
                pointPosition = CDbl(pGPValue.GetAsText)
            End If

            pGPParam = CType(pArray.Element(2), IGPParameter)
            pGPValue = pGPParam.Value
            If TypeOf pGPValue Is IGPVariable Then
                pGPValue = CType(pGPUtilities, ESRI.ArcGIS.Geoprocessing.IGPUtilities).UnpackGPValue(pGPValue)
            End If
            Dim strUnits As String = pGPValue.GetAsText

            ' Matches Validate, which also treats a blank unit as Dataset Units.
            If Len(strUnits) = 0 Then
                strUnits = "Dataset Units"
            End If

            pGPParam = CType(pArray.Element(3), IGPParameter)
            pGPValue = pGPParam.Value
            If TypeOf pGPValue Is IGPVariable Then
                pGPValue = CType(pGPUtilities, ESRI.ArcGIS.Geoprocessing.IGPUtilities).UnpackGPValue(pGPValue)
            End If
            Dim intPrecision As Integer

            If Len(pGPValue.GetAsText) = 0 Then
                ' A blank precision gives 2 decimal places.
                intPrecision = 2
            Else
                ' CInt rounds a fractional entry to the nearest integer with halves to even, so
                ' 2.5 becomes 2 and 3.5 becomes 4.
                intPrecision = CInt(pGPValue.GetAsText)
            End If

            pGPParam = CType(pArray.Element(4), IGPParameter)
            pGPValue = pGPParam.Value
            If TypeOf pGPValue Is IGPVariable Then
                pGPValue = CType(pGPUtilities, ESRI.ArcGIS.Geoprocessing.IGPUtilities).UnpackGPValue(pGPValue)
            End If
            Dim bUseDirections As Boolean

            Dim pBoolean As IGPBoolean
            pBoolean = CType(pGPValue, IGPBoolean)
            bUseDirections = pBoolean.Value

            'execute function
            Dim strMsg As String = String.Empty


            ' The helper returns a success flag; on False, the text in strMsg is appended to the
            ' reported error.
            Dim bOK As Boolean = ET_PolylineCoordinates(inputFeatureClass, pointPosition, strUnits, bUseDirections, intPrecision, strMsg)

            If bOK = False Then
                message.AddError(2, "Error occured in Polyline Coordinates function " & strMsg)
                Exit Sub
            End If
        Catch
            ' Exceptions are turned into error messages instead of propagating out of Execute.
            message.AddError(2, "Polyline Coordinates error: " _
                & Err.Description)
        End Try
    End Sub
#End Region

End Class
