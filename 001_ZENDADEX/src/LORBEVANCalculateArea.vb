' Calculates polygon areas for an input layer by handing its feature class, a calculation spatial
' reference, output units and an area field name to LORBEVANFunctions.ET_CalcArea. ParameterInfo
' defines five parameters in a fixed order: input polygon layer, optional calculation spatial
' reference, optional output units, optional area field, and a derived output feature class.
' Validate runs the framework's internal validation, adds checks for each parameter and builds the
' derived output's schema. Execute reads the same positions, fills in defaults and calls the area
' function. Indexes 0 to 4 are hard-coded in all three, so reordering parameters in ParameterInfo
' means changing Validate and Execute too.
Imports System
Imports System.Runtime.InteropServices
Imports System.Windows.Forms

Imports ESRI.ArcGIS
Imports ESRI.ArcGIS.ADF.CATIDs
Imports ESRI.ArcGIS.CatalogUI
Imports ESRI.ArcGIS.esriSystem
Imports ESRI.ArcGIS.Geodatabase
Imports ESRI.ArcGIS.Geometry
Imports ESRI.ArcGIS.Geoprocessing
Imports ESRI.ArcGIS.DataSourcesFile



Public Class LORBEVANCalculateArea
    Implements IGPFunction
    Implements IGPToolBackground

#Region "Class Members"

    ''' <summary>
    ''' Scratch holder for the parameter value being examined. Validate and Execute overwrite it for
    ''' every parameter, so it carries nothing useful between calls.
    ''' </summary>
    Private pGPValue As IGPValue
    ''' <summary>
    ''' Validate sets this once from ParameterInfo and reuses it while it is not Nothing. Execute
    ''' replaces it with the run's parameter values.
    ''' </summary>
    Private pArray As IArray
    ''' <summary>
    ''' One GPUtilities instance serves all unpacking, packing, decoding and internal validation in
    ''' this class.
    ''' </summary>
    Private pGPUtilities As GPUtilities = New GPUtilitiesClass

#End Region

#Region "IGPToolBackground Members"
    ''' <summary>
    ''' Background permission comes from the shared ETCommon setting. The setter ignores whatever is
    ''' assigned, so callers cannot change the answer.
    ''' </summary>
    Public Property CanRunInBackground() As Boolean Implements IGPToolBackground.CanRunInBackground
        Get
            Return ETCommon.ET_AllowBackground
        End Get
        Set(ByVal value As Boolean)

        End Set
    End Property
#End Region

#Region "IGPFunction Members"

    'User defined functions
    Private ReadOnly Property IGPFunction_DisplayName() As String Implements ESRI.ArcGIS.Geoprocessing.IGPFunction.DisplayName
        Get
            Return "Calculate Area"
        End Get
    End Property
    Private ReadOnly Property IGPFunction_FullName() As ESRI.ArcGIS.esriSystem.IName Implements ESRI.ArcGIS.Geoprocessing.IGPFunction.FullName
        Get
            ' Delegates to the shared name factory with this tool's fixed argument.
            Return LORBEVANUtils.CreateFunctionNames(37)
        End Get
    End Property

    Private ReadOnly Property IGPFunction_HelpContext() As Integer Implements ESRI.ArcGIS.Geoprocessing.IGPFunction.HelpContext
        Get
            ' Returns the Help Context ID to the Esri help system
            Return 1138
        End Get
    End Property
    ''' <summary>
    ''' The help file is looked up in the running application's directory, not in a configured path.
    ''' </summary>
    Private ReadOnly Property IGPFunction_HelpFile() As String Implements ESRI.ArcGIS.Geoprocessing.IGPFunction.HelpFile
        Get
            ' Returns the path to the .CHM file
            Return My.Application.Info.DirectoryPath & "\VelriVan.chm"
        End Get
    End Property

    Private ReadOnly Property IGPFunction_MetadataFile() As String Implements ESRI.ArcGIS.Geoprocessing.IGPFunction.MetadataFile
        Get
            Return "LORBEVANCalculateArea.xml"
        End Get
    End Property
    Private ReadOnly Property IGPFunction_Name() As String Implements ESRI.ArcGIS.Geoprocessing.IGPFunction.Name
        Get
            Return "LORBEVANCalculateArea"
        End Get
    End Property
    ''' <summary>
    ''' No custom dialog is supplied, so the framework shows its standard parameter dialog.
    ''' </summary>
    Private ReadOnly Property IGPFunction_DialogCLSID() As ESRI.ArcGIS.esriSystem.UID Implements ESRI.ArcGIS.Geoprocessing.IGPFunction.DialogCLSID
        Get
            'return the clsid for the dialog
            Return Nothing
        End Get
    End Property
    Private Function IGPFunction_GetRenderer(ByVal pParam As ESRI.ArcGIS.Geoprocessing.IGPParameter) As Object Implements ESRI.ArcGIS.Geoprocessing.IGPFunction.GetRenderer
        Return Nothing
    End Function
    ''' <summary>
    ''' Always reports itself as licensed, so the tool is never disabled for licensing reasons.
    ''' </summary>
    Private Function IGPFunction_IsLicensed() As Boolean Implements ESRI.ArcGIS.Geoprocessing.IGPFunction.IsLicensed
        Return True
    End Function
    ''' <summary>
    ''' Builds a new parameter array on every read. The order of the Add calls fixes the indexes
    ''' that Validate and Execute use, and any exception while building makes the property return
    ''' Nothing.
    ''' </summary>
    Private ReadOnly Property IGPFunction_ParameterInfo() As ESRI.ArcGIS.esriSystem.IArray Implements ESRI.ArcGIS.Geoprocessing.IGPFunction.ParameterInfo
        Get
            Dim [paramArray] As IArray
            Dim paraminfo As IArray
            Dim param As IGPParameterEdit

            ' This UID is later assigned as the area field parameter's control, replacing the
            ' default control for that parameter.
            Dim basicOperator As IUID = New UIDClass

            Try
                'Use basic operator
                basicOperator.Value = "{DA8EA070-AD53-11D5-A685-0008C711C8C1}"

                'Array's elements are parameter objects
                paraminfo = New ArrayClass

                'Input Dataset variable
                param = New GPParameterClass
                ' Only polygon feature layers pass this domain, so line or point layers are
                ' rejected by the framework's internal validation.
                Dim fcDomain As IGPFeatureClassDomain = New GPFeatureClassDomainClass
                fcDomain.AddType(esriGeometryType.esriGeometryPolygon)
                param.DataType = New GPFeatureLayerType
                param.Domain = fcDomain
                param.Value = New GPFeatureLayer
                param.Direction = esriGPParameterDirection.esriGPParameterDirectionInput
                param.DisplayName = "Input Dataset"
                param.Name = "input_dataset"
                param.Enabled = True
                param.ParameterType = esriGPParameterType.esriGPParameterTypeRequired
                paraminfo.Add(param)

                'Calculations spatial reference
                param = New GPParameterClass
                param.DataType = New GPSpatialReferenceType
                param.Value = New GPSpatialReference
                param.Direction = esriGPParameterDirection.esriGPParameterDirectionInput
                param.DisplayName = "Calculations spatial reference"
                param.Enabled = True
                param.Name = "calc_spatial_reference"
                param.ParameterType = esriGPParameterType.esriGPParameterTypeOptional
                paraminfo.Add(param)

                'Output units
                param = New GPParameterClass
                param.DataType = New GPStringType
                param.Value = New GPString
                param.Direction = esriGPParameterDirection.esriGPParameterDirectionInput
                param.DisplayName = "Output units"
                param.Enabled = True
                param.Name = "output_units"
                param.ParameterType = esriGPParameterType.esriGPParameterTypeOptional
                param.AddDependency("input_dataset")
                Dim domainEnv5 As IGPCodedValueDomain = New GPCodedValueDomainClass
                domainEnv5.AddStringCode("Square Meters", "Square Meters")
                domainEnv5.AddStringCode("Square Kilometers", "Square Kilometers")
                domainEnv5.AddStringCode("Acres", "Acres")
                domainEnv5.AddStringCode("Square Miles", "Square Miles")
                domainEnv5.AddStringCode("Hectares", "Hectares")
                domainEnv5.AddStringCode("Square Yards", "Square Yards")
                domainEnv5.AddStringCode("Square Feet", "Square Feet")
                ' The empty code lets the units be left blank, and Execute then falls back to
                ' Square Meters.
                domainEnv5.AddStringCode("", "")
                param.Domain = domainEnv5
                paraminfo.Add(param)

                ' Area field
                param = New GPParameterClass
                param.DataType = New FieldTypeClass
                ' Only the four numeric field types are accepted here. Validate additionally warns
                ' when the chosen field is not Double.
                Dim areafieldDomain As IGPFieldDomain = New GPFieldDomainClass
                areafieldDomain.AddType(esriFieldType.esriFieldTypeSmallInteger)
                areafieldDomain.AddType(esriFieldType.esriFieldTypeInteger)
                areafieldDomain.AddType(esriFieldType.esriFieldTypeSingle)
                areafieldDomain.AddType(esriFieldType.esriFieldTypeDouble)
                param.Domain = areafieldDomain
                param.Value = New Field
                param.Direction = esriGPParameterDirection.esriGPParameterDirectionInput
                param.DisplayName = "Area field"
                param.Enabled = True
                ' The dependency on input_dataset makes the field choices come from the input
                ' layer's fields.
                param.AddDependency("input_dataset")
                param.Name = "area_field"
                param.ParameterType = esriGPParameterType.esriGPParameterTypeOptional
                param.ControlCLSID = basicOperator
                paraminfo.Add(param)

                ' Output feature class
                param = New GPParameterClass
                param.DataType = New DEFeatureClassType
                param.Value = New DEFeatureClass
                param.Direction = esriGPParameterDirection.esriGPParameterDirectionOutput
                param.DisplayName = "Output Feature Class"
                param.Enabled = True
                param.Name = "out_feature_class"
                ' Derived, so the user never enters it. Validate fills it with a clone of the
                ' input's description plus the area field.
                param.ParameterType = esriGPParameterType.esriGPParameterTypeDerived
                paraminfo.Add(param)

                'Return value
                [paramArray] = paraminfo
            Catch ex As Exception
                [paramArray] = Nothing
            End Try
            Return [paramArray]
        End Get
    End Property
    ''' <summary>
    ''' Validation is run by the framework while parameters are edited. The framework's own messages
    ''' come first, then they are replaced per parameter index with tool-specific warnings or
    ''' errors.
    ''' </summary>
    Private Function IGPFunction_Validate(ByVal paramvalues As ESRI.ArcGIS.esriSystem.IArray, ByVal updateValues As Boolean, ByVal envMgr As ESRI.ArcGIS.Geoprocessing.IGPEnvironmentManager) As ESRI.ArcGIS.Geodatabase.IGPMessages Implements ESRI.ArcGIS.Geoprocessing.IGPFunction.Validate
        Dim messageArray As IGPMessages = New GPMessagesClass
        Dim inputGPMsg As IGPMessage
        Dim updateGPMsg As IGPMessage
        Dim inputGPParam As IGPParameter
        Dim updateGPParam As IGPParameter

        Dim pInFeatureClass As IFeatureClass = Nothing
        Dim strDefQuery As String = String.Empty


        Try
            'Create a parameter array
            If pArray Is Nothing Then
                ' Definitions are built only on the first call and reused afterwards.
                pArray = Me.IGPFunction_ParameterInfo
            End If

            'Get Default messages
            messageArray = Me.pGPUtilities.InternalValidate(pArray, paramvalues, updateValues, True, envMgr)

            ' Order matters: index 0 sets pInFeatureClass, and index 1 reads it in the same pass.
            For i = 0 To pArray.Count - 1
                inputGPParam = pArray.Element(i)
                updateGPParam = paramvalues.Element(i)
                'Set the value if required
                pGPValue = Me.pGPUtilities.UnpackGPValue(updateGPParam)

                inputGPMsg = messageArray.GetMessage(i)

                ' A non-empty value gets content checks. An empty value only triggers the spatial
                ' reference warning for index 1.
                If Not pGPValue.IsEmpty() Then
                    Select Case i
                        Case 0 ' Input Dataset
                            ' The feature class is decoded only if the dataset exists. Otherwise
                            ' pInFeatureClass stays Nothing and the spatial reference checks at
                            ' index 1 are skipped.
                            If Me.pGPUtilities.Exists(pGPValue) Then
                                Dim strTemp As String = pGPValue.GetAsText()
                                If strTemp.Contains("%") Then
                                    strTemp = ET_Utils.ET_DecodeVars(strTemp)
                                End If

                                Me.pGPUtilities.DecodeFeatureLayer(pGPValue, pInFeatureClass, Nothing)
                            End If

                            ' Working on a clone keeps the field added below out of the input
                            ' parameter's own value. The clone becomes the derived output instead.
                            Dim pClone As IClone = pGPValue
                            Dim pGPValue5 = CType(pClone.Clone, IGPValue)
                            Dim pDETable As IDETable = Me.pGPUtilities.DecodeDETable(pGPValue5)
                            If Not pDETable Is Nothing Then
                                Dim pFieldsEdit As IFieldsEdit = pDETable.Fields


                                Dim updateGPParamAF = paramvalues.Element(3)
                                Dim pGPValue8 = Me.pGPUtilities.UnpackGPValue(updateGPParamAF)
                                ' With no area field chosen, the schema gets a Double field named
                                ' ET_Area unless one already exists, matching the default Execute
                                ' uses.
                                If pGPValue8.IsEmpty Then
                                    Dim istUniFieldIdx As Integer = pFieldsEdit.FindField("ET_Area")

                                    If istUniFieldIdx = -1 Then
                                        Dim pFieldOut1 As IFieldEdit = New ESRI.ArcGIS.Geodatabase.Field
                                        pFieldOut1.Name = "ET_Area"
                                        pFieldOut1.Type = esriFieldType.esriFieldTypeDouble
                                        pFieldsEdit.AddField(pFieldOut1)
                                    End If
                                Else
                                    Dim AFieldName = pGPValue8.GetAsText()

                                    Dim pInFieldIndex As Integer = pDETable.Fields.FindField(AFieldName)

                                    ' For example, typing AREA_HA when the input has no such field
                                    ' raises a warning on parameter 3, and a Double AREA_HA is
                                    ' added to the derived schema so later tools can see it.
                                    If pInFieldIndex = -1 Then
                                        messageArray.ReplaceWarning(3, "Field not found. New field will be created.")

                                        Dim pFieldOut1 As IFieldEdit = New ESRI.ArcGIS.Geodatabase.Field
                                        pFieldOut1.Name = AFieldName
                                        pFieldOut1.Type = esriFieldType.esriFieldTypeDouble
                                        pFieldsEdit.AddField(pFieldOut1)
                                    Else
                                        Dim pInField As IField = pDETable.Fields.Field(pInFieldIndex)
                                        ' An existing Integer or Single field is allowed but
                                        ' produces a rounding warning on parameter 3.
                                        If pInField.Type <> esriFieldType.esriFieldTypeDouble Then
                                            messageArray.ReplaceWarning(3, "The selected field is not of Double type. The value will be rounded.")
                                        End If
                                    End If
                                     
                                End If


                                ' Writes the extended field collection back onto the cloned table
                                ' description.
                                pDETable.Fields = pFieldsEdit

                                Dim updateAFGp = paramvalues.Element(4)
                                ' Packing the clone into parameter 4 updates the derived output
                                ' that downstream tools read.
                                Me.pGPUtilities.PackGPValue(pGPValue5, updateAFGp)
                            End If
                        Case 1
                            ' Input spatial reference

                            If TypeOf pGPValue Is IGPVariable Then
                                ' Model variables wrap the real spatial reference value, so it is
                                ' unwrapped before casting.
                                pGPValue = Me.pGPUtilities.UnpackGPValue(pGPValue) ' This works if value is a  IGPVariable
                            End If

                            Dim pSpatialRefGP As IGPSpatialReference = pGPValue
                            Dim pOutSR As ISpatialReference = pSpatialRefGP.SpatialReference

                            If Not pInFeatureClass Is Nothing Then
                                Dim pInDS As IGeoDataset = pInFeatureClass
                                Dim pInSR As ISpatialReference = pInDS.SpatialReference

                                ' A differing geographic coordinate system is an error here, and
                                ' Exit Select skips the unit warnings below. Execute does not
                                ' error on a mismatch; it warns and falls back instead.
                                If Not ETCommon.ET_CompareGCS(pInSR, pOutSR) Then
                                    messageArray.ReplaceError(i, 2, "The Calculate Spatial reference should have the same Geographic Coordinate System as the input datasets.")
                                    Exit Select
                                End If

                                ' A geographic system warns that areas come out in degrees. An
                                ' unknown system warns that areas use the dataset's units.
                                If TypeOf pOutSR Is IGeographicCoordinateSystem Then
                                    messageArray.ReplaceWarning(i, "The selected Coordinate System is Geographic, the results for the Area will be in decimal degrees!!!")

                                ElseIf TypeOf pOutSR Is IUnknownCoordinateSystem Then
                                    messageArray.ReplaceWarning(i, "UNKNOWN Coordinate System, the results for the Area will be in the units of the dataset.")
                                End If
                            End If

                        Case 2 ' Output Units

                        Case 3  'Output Field

                        Case 4  'Output Feature Class
                    End Select
                Else
                    Select Case i

                        ' With no calculation spatial reference, Execute uses the input's own, so
                        ' a geographic input is flagged now.
                        Case 1 ' Input spatial reference
                            If Not pInFeatureClass Is Nothing Then
                                Dim pInDS As IGeoDataset = pInFeatureClass
                                Dim pInSR As ISpatialReference = pInDS.SpatialReference

                                If TypeOf pInSR Is IGeographicCoordinateSystem Then
                                    messageArray.ReplaceWarning(i, "Unless a PROJECTED Coordinate System is selected, the results for the Area will be in decimal degrees!!!")

                                End If
                            End If
                    End Select
                End If
            Next

            'Return any messages to the GP framework
            Return messageArray

        Catch ex As Exception
            'Catch knownable error and display it.
            messageArray.AddError(2, "EH " & Err.Description & " Validate")
            ' Exceptions are turned into an error message and returned instead of thrown, so the
            ' framework still receives a message set.
            Return messageArray
        End Try

    End Function

    ''' <summary>
    ''' Reads parameters by the same fixed indexes as ParameterInfo and resolves the spatial
    ''' reference with a fallback. It then defaults the units and field name and calls ET_CalcArea.
    ''' Failures become error messages rather than exceptions.
    ''' </summary>
    Private Sub IGPFunction_Execute(ByVal paramvalues As ESRI.ArcGIS.esriSystem.IArray, ByVal trackcancel As ESRI.ArcGIS.esriSystem.ITrackCancel, ByVal envMgr As ESRI.ArcGIS.Geoprocessing.IGPEnvironmentManager, ByVal message As ESRI.ArcGIS.Geodatabase.IGPMessages) Implements ESRI.ArcGIS.Geoprocessing.IGPFunction.Execute
        'Get parameters from the parameter array
        Dim blnOK As Boolean
        Dim gpParam As IGPParameter
        Dim InputFeatureClass As IFeatureClass = Nothing
        Dim CalculatePCS As ISpatialReference = Nothing

        Try
            ' From here pArray holds this run's values rather than the parameter definitions.
            pArray = paramvalues

            'Input FC
            gpParam = pArray.Element(0)
            pGPValue = gpParam.Value

            'Handle the necessary conversion between IGPVariable and its
            'underlying data element (i.e. GPLong or GPString etc.)
            'Requests to use them should use pGPValue, which is IGPValue
            '**************************************************************
            If TypeOf pGPValue Is IGPVariable Then
                pGPValue = Me.pGPUtilities.UnpackGPValue(pGPValue) ' This works if value is a  IGPVariable
            End If
            '**************************************************************

            Me.pGPUtilities.DecodeFeatureLayer(pGPValue, InputFeatureClass, Nothing)

            ' The input feature class was decoded just above and is needed here to compare spatial
            ' references.
            gpParam = pArray.Element(1)
            pGPValue = gpParam.Value
            If TypeOf pGPValue Is IGPVariable Then
                pGPValue = Me.pGPUtilities.UnpackGPValue(pGPValue) ' This works if value is a  IGPVariable
            End If
            If Not pGPValue.IsEmpty() Then
                Dim CalculatePCSGP As IGPSpatialReference = pGPValue
                CalculatePCS = CalculatePCSGP.SpatialReference

                Dim pInGDS As IGeoDataset = InputFeatureClass
                Dim pInSR As ISpatialReference = pInGDS.SpatialReference
                ' Unlike Validate, a mismatch here is not fatal. A warning is added and the
                ' input's own spatial reference is used instead.
                If Not ETCommon.ET_CompareGCS(pInSR, CalculatePCS) Then
                    message.AddWarning("The Calculate Spatial reference has different Geographic Coordinate System from the input datasets.  The value will be ignored")

                    CalculatePCS = pInSR
                End If
            Else
                ' No calculation spatial reference given, so areas are computed in the input
                ' feature class's own spatial reference.
                Dim pInGDS As IGeoDataset = InputFeatureClass
                CalculatePCS = pInGDS.SpatialReference
            End If

            'Output Units
            gpParam = pArray.Element(2)
            pGPValue = gpParam.Value
            If TypeOf pGPValue Is IGPVariable Then
                pGPValue = Me.pGPUtilities.UnpackGPValue(pGPValue) ' This works if value is a  IGPVariable
            End If
            Dim OutputUnits As String = pGPValue.GetAsText()
            ' A blank units value, allowed by the empty domain code, becomes Square Meters.
            If Len(OutputUnits) = 0 Then OutputUnits = "Square Meters"

            'Area field
            gpParam = pArray.Element(3)
            pGPValue = gpParam.Value
            If TypeOf pGPValue Is IGPVariable Then
                pGPValue = Me.pGPUtilities.UnpackGPValue(pGPValue) ' This works if value is a  IGPVariable
            End If
            Dim OutputField As String = pGPValue.GetAsText()
            ' A blank field name becomes ET_Area, the same name Validate added to the derived
            ' schema.
            If Len(OutputField) = 0 Then OutputField = "ET_Area"

            Dim strMessage As String = String.Empty
            ' When ET_CalcArea returns False, strMessage is appended to the error text.
            blnOK = LORBEVANFunctions.ET_CalcArea(InputFeatureClass, CalculatePCS, OutputUnits, OutputField, strMessage)
            If Not blnOK Then
                message.AddError(2, "Error occured in Calculate Area function " & strMessage)
                Return
            End If

            
        Catch ex As Exception
            ' Any exception is reported through the message object instead of propagating to the
            ' framework.
            message.AddError(2, "Calculate Area error: " & Err.Description)
        End Try


    End Sub
#End Region

End Class
