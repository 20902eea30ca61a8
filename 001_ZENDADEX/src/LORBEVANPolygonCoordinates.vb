' Defines a geoprocessing tool that adds polygon coordinate fields to a polygon layer and fills
' them. ParameterInfo declares six parameters in a fixed order. Validate reads them in that order,
' because the input clone from index 0 and the option text from index 1 are needed at index 2,
' where the X/Y or Lon/Lat fields are added to the derived output schema. Execute reads the same
' positions, applies defaults for blank values and passes everything to
' LORBEVANFunctions.ET_PolygonCoordinates. The fields pArray and pGPValue are shared by Validate
' and Execute, so both methods overwrite them as they run.
Imports System
Imports ESRI.ArcGIS.Geodatabase
Imports ESRI.ArcGIS.Geoprocessing
Imports ESRI.ArcGIS.esriSystem
Imports ESRI.ArcGIS.DataSourcesFile
Imports ESRI.ArcGIS.Geometry
Imports ESRI.ArcGIS.CatalogUI

#Region "Class LORBEVANPolygonCoordinates "

Public Class LORBEVANPolygonCoordinates
    Implements IGPFunction, IGPToolBackground

    ''' <summary>
    ''' Scratch holder for the value currently being unpacked; Validate and Execute both reassign it
    ''' at each parameter step.
    ''' </summary>
    Private pGPValue As IGPValue
    ''' <summary>
    ''' Parameter definitions used by Validate; built lazily from ParameterInfo on first validation
    ''' and replaced by the incoming values in Execute.
    ''' </summary>
    Private pArray As IArray
    Private pGPUtilities As GPUtilities = New GPUtilities

#Region "IGPToolBackground Members"
    ''' <summary>
    ''' The value passed to the setter is discarded, so the background ability always comes from
    ''' ET_AllowBackground.
    ''' </summary>
    Public Property CanRunInBackground() As Boolean Implements ESRI.ArcGIS.Geoprocessing.IGPToolBackground.CanRunInBackground
        Get
            Return ET_AllowBackground()
        End Get
        Set(ByVal value As Boolean)
            ' Do nothing
        End Set
    End Property
#End Region

#Region "IGPFunction Members"

    Private ReadOnly Property IGPFunction_DisplayName() As String Implements ESRI.ArcGIS.Geoprocessing.IGPFunction.DisplayName
        Get
            Return "Polygon Coordinates"
        End Get
    End Property

    Private ReadOnly Property IGPFunction_FullName() As ESRI.ArcGIS.esriSystem.IName Implements ESRI.ArcGIS.Geoprocessing.IGPFunction.FullName
        Get
            Return LORBEVANUtils.CreateFunctionNames(43)
        End Get
    End Property

    Private ReadOnly Property IGPFunction_HelpContext() As Integer Implements ESRI.ArcGIS.Geoprocessing.IGPFunction.HelpContext
        Get
            Return 1142
        End Get
    End Property

    Private ReadOnly Property IGPFunction_HelpFile() As String Implements ESRI.ArcGIS.Geoprocessing.IGPFunction.HelpFile
        Get
            ' The compiled help file is expected beside the running application's directory, not
            ' in the current working directory.
            Return My.Application.Info.DirectoryPath & "\ETGeoWizards.chm"
        End Get
    End Property

    Private ReadOnly Property IGPFunction_MetadataFile() As String Implements ESRI.ArcGIS.Geoprocessing.IGPFunction.MetadataFile
        Get
            Return "LORBEVANPolygonCoordinates.xml"
        End Get
    End Property

    Private ReadOnly Property IGPFunction_Name() As String Implements ESRI.ArcGIS.Geoprocessing.IGPFunction.Name
        Get
            Return "LORBEVANPolygonCoordinates"

        End Get
    End Property

    Private ReadOnly Property IGPFunction_DialogCLSID() As ESRI.ArcGIS.esriSystem.UID Implements ESRI.ArcGIS.Geoprocessing.IGPFunction.DialogCLSID
        Get
            IGPFunction_DialogCLSID = Nothing
        End Get
    End Property

    Private Function IGPFunction_GetRenderer(ByVal pParam As IGPParameter) As Object Implements ESRI.ArcGIS.Geoprocessing.IGPFunction.GetRenderer
        Return Nothing
    End Function

    Private Function IGPFunction_IsLicensed() As Boolean Implements ESRI.ArcGIS.Geoprocessing.IGPFunction.IsLicensed
        Return True
    End Function

    ''' <summary>
    ''' Builds a fresh array each time it is read, so callers get new parameter objects rather than
    ''' shared ones; the index of each Add is the position Validate and Execute rely on.
    ''' </summary>
    Private ReadOnly Property IGPFunction_ParameterInfo() As ESRI.ArcGIS.esriSystem.IArray Implements ESRI.ArcGIS.Geoprocessing.IGPFunction.ParameterInfo
        Get
            Try
                Dim parameterArray As IArray = New ESRI.ArcGIS.esriSystem.Array
                Dim domain As IGPCodedValueDomain
                Dim FeatureClassDomain As IGPFeatureClassDomain
                Dim NumericDomain As IGPNumericDomain
                Dim parameter As IGPParameterEdit

                'param input dataset
                parameter = New GPParameter
                FeatureClassDomain = New GPFeatureClassDomain
                ' Restricts the input to layers whose geometry is polygon; other geometry types
                ' fail domain validation.
                FeatureClassDomain.AddType(esriGeometryType.esriGeometryPolygon)
                parameter.DataType = New GPFeatureLayerType
                parameter.Domain = FeatureClassDomain
                parameter.Value = New GPFeatureLayer
                parameter.Direction = esriGPParameterDirection.esriGPParameterDirectionInput
                parameter.DisplayName = "Input Dataset"
                parameter.Name = "input_dataset"
                parameter.Enabled = True
                parameter.ParameterType = esriGPParameterType.esriGPParameterTypeRequired
                parameterArray.Add(parameter)


                'calculate option
                parameter = New GPParameter
                parameter.DataType = New GPStringType
                parameter.Value = New GPString
                parameter.Direction = esriGPParameterDirection.esriGPParameterDirectionInput
                parameter.DisplayName = "Calculate option"
                parameter.Enabled = True
                parameter.Name = "calculate_option"
                parameter.ParameterType = esriGPParameterType.esriGPParameterTypeRequired
                ' Tying this choice to the input layer makes the framework revalidate it whenever
                ' the input changes.
                parameter.AddDependency("input_dataset")

                domain = New GPCodedValueDomain
                domain.AddStringCode("Center", "Center")
                domain.AddStringCode("Label", "Label")
                ' The empty code lets the option be left blank; Validate then skips adding fields,
                ' and Execute treats blank as "Center".
                domain.AddStringCode("", "")
                parameter.Domain = domain
                parameterArray.Add(parameter)

                'output units
                parameter = New GPParameter
                parameter.DataType = New GPStringType
                parameter.Value = New GPString
                parameter.Direction = esriGPParameterDirection.esriGPParameterDirectionInput
                parameter.DisplayName = "Output units"
                parameter.Enabled = True
                parameter.Name = "output_units"
                parameter.ParameterType = esriGPParameterType.esriGPParameterTypeOptional
                parameter.AddDependency("input_dataset")

                domain = New GPCodedValueDomain
                domain.AddStringCode("Dataset Units", "Dataset Units")
                domain.AddStringCode("Decimal Degrees", "Decimal Degrees")
                domain.AddStringCode("Degrees Minutes Seconds", "Degrees Minutes Seconds")
                ' A blank unit choice is allowed here; Validate and Execute both handle it as
                ' "Dataset Units".
                domain.AddStringCode("", "")
                parameter.Domain = domain
                parameterArray.Add(parameter)

                'precision
                parameter = New GPParameter
                parameter.DataType = New GPDoubleType
                parameter.Value = New GPDouble
                parameter.Direction = esriGPParameterDirection.esriGPParameterDirectionInput
                parameter.DisplayName = "Precision (0..8) - places after the decimal point"
                parameter.Enabled = True
                parameter.Name = "precision"
                parameter.ParameterType = esriGPParameterType.esriGPParameterTypeOptional

                NumericDomain = New GPNumericDomain
                NumericDomain.AllowEmpty = False
                NumericDomain.LowLimit = 0
                NumericDomain.LowLimitInclusive = True
                ' Together with the inclusive low limit of 0 and AllowEmpty False, the accepted
                ' precision range is 0 to 8 inclusive.
                NumericDomain.SetHighLimit(True, 8)
                parameter.Domain = NumericDomain
                parameterArray.Add(parameter)

                'use direction
                parameter = New GPParameter
                parameter.DataType = New GPBooleanType
                parameter.Value = New GPBoolean
                parameter.Direction = esriGPParameterDirection.esriGPParameterDirectionInput
                parameter.DisplayName = "Use direction for coordinates in Degrees Minutes Seconds"
                parameter.Enabled = True
                parameter.Name = "use_direction"
                parameter.ParameterType = esriGPParameterType.esriGPParameterTypeOptional
                parameterArray.Add(parameter)

                'output feature class
                parameter = New GPParameter
                parameter.DataType = New GPFeatureLayerType
                parameter.Value = New GPFeatureLayer
                parameter.Direction = esriGPParameterDirection.esriGPParameterDirectionOutput
                parameter.DisplayName = "Output Feature Class"
                parameter.Enabled = True
                parameter.Name = "out_feature_class"
                ' Derived, so the user never supplies it; Validate writes the input layer's clone
                ' with the added fields into this slot at index 5.
                parameter.ParameterType = esriGPParameterType.esriGPParameterTypeDerived
                parameterArray.Add(parameter)

                Return parameterArray
            Catch
                ' Any failure while building the definitions yields Nothing instead of a partial
                ' array.
                Return Nothing
            End Try
        End Get
    End Property

    ''' <summary>
    ''' Runs the framework's standard checks first, then walks the parameters by index so earlier
    ''' values can feed later ones; only index 2 does extra work.
    ''' </summary>
    Private Function IGPFunction_Validate(ByVal paramvalues As ESRI.ArcGIS.esriSystem.IArray, ByVal updateValues As Boolean, ByVal envMgr As ESRI.ArcGIS.Geoprocessing.IGPEnvironmentManager) As ESRI.ArcGIS.Geodatabase.IGPMessages Implements ESRI.ArcGIS.Geoprocessing.IGPFunction.Validate
        Dim pGPMessages As IGPMessages = New GPMessages
        Dim i As Integer
        Dim pCloneEnvironmentManager As IClone = Nothing
        Dim pGPParameter, pNewGPParameter As IGPParameter
        Dim pGPMessage As IGPMessage
        Dim sOutputUnitsOption As String
        Dim sCalculateOption As String = String.Empty
        Dim pVarName As String
        Dim pInputValue As IGPValue = Nothing
        Dim pOutputValue As IGPValue = Nothing
        Dim pTableName As IDETable
        Dim pNewField As IFieldEdit
        Dim pFields As IFieldsEdit
        Dim vFieldIndex As Integer

        Try
            ' The definitions are built only once and then reused on later validations.
            If pArray Is Nothing Then
                pArray = IGPFunction_ParameterInfo
            End If

            ' The messages returned here are indexed like the parameters, which is why
            ' GetMessage(i) lines up with Element(i).
            pGPMessages = pGPUtilities.InternalValidate(pArray, paramvalues, updateValues, True, envMgr)

            For i = 0 To pArray.Count - 1
                pGPParameter = pArray.Element(i)
                pNewGPParameter = paramvalues.Element(i)
                pGPValue = pGPUtilities.UnpackGPValue(pNewGPParameter)

                pGPMessage = pGPMessages.GetMessage(i)

                Select Case i
                    Case 0 'Input dataset name

                        ' An empty input leaves pOutputValue as Nothing, so the field step at
                        ' index 2 does nothing.
                        If pGPValue.IsEmpty = False Then
                            If pGPUtilities.Exists(pGPValue) = True Then
                                If (pGPUtilities.Exists(pGPValue) = True) Then
                                    pVarName = pGPValue.GetAsText
                                    If pVarName.Contains("%") Then pVarName = ET_Utils.ET_DecodeVars(pVarName)
                                    pInputValue = pGPValue
                                End If
                            End If

                            ' Cloning keeps the schema edits made at index 2 on a copy, so the
                            ' input value itself keeps its original fields.
                            pCloneEnvironmentManager = CType(pGPValue, IClone)
                            pOutputValue = CType(pCloneEnvironmentManager.Clone, IGPValue)
                        End If

                    Case 1 'Calculate Option
                        If pGPValue.IsEmpty = False Then
                            sCalculateOption = pGPValue.GetAsText
                        End If

                    Case 2 'Output units
                        ' Field names are built from the option text, e.g. "Label" with "Decimal
                        ' Degrees" gives Label_Lon and Label_Lat, so nothing is added until both
                        ' an input and a non-blank option are known.
                        If pOutputValue IsNot Nothing And Not sCalculateOption = String.Empty Then
                            pTableName = pGPUtilities.DecodeDETable(pOutputValue)

                            sOutputUnitsOption = pGPValue.GetAsText
                            pFields = pTableName.Fields
                            Select Case sOutputUnitsOption
                                ' A blank unit choice falls through to the same X/Y double fields
                                ' as "Dataset Units".
                                Case "Dataset Units", String.Empty
                                    vFieldIndex = pFields.FindField(sCalculateOption & "_X")
                                    ' FindField returns -1 when the name is absent; checking first
                                    ' avoids adding a duplicate if the input already has the field
                                    ' or validation runs again.
                                    If vFieldIndex = -1 Then
                                        pNewField = New Field
                                        pNewField.Name = sCalculateOption & "_X"
                                        pNewField.Type = esriFieldType.esriFieldTypeDouble
                                        pFields.AddField(pNewField)
                                    End If
                                    vFieldIndex = pFields.FindField(sCalculateOption & "_Y")
                                    If vFieldIndex = -1 Then
                                        pNewField = New Field
                                        pNewField.Name = sCalculateOption & "_Y"
                                        pNewField.Type = esriFieldType.esriFieldTypeDouble
                                        pFields.AddField(pNewField)
                                    End If

                                Case "Decimal Degrees"
                                    vFieldIndex = pFields.FindField(sCalculateOption & "_Lon")
                                    If vFieldIndex = -1 Then
                                        pNewField = New Field
                                        pNewField.Name = sCalculateOption & "_Lon"
                                        pNewField.Type = esriFieldType.esriFieldTypeDouble
                                        pFields.AddField(pNewField)
                                    End If
                                    vFieldIndex = pFields.FindField(sCalculateOption & "_Lat")
                                    If vFieldIndex = -1 Then
                                        pNewField = New Field
                                        pNewField.Name = sCalculateOption & "_Lat"
                                        pNewField.Type = esriFieldType.esriFieldTypeDouble
                                        pFields.AddField(pNewField)
                                    End If

                                ' Unlike decimal degrees, the degrees-minutes-seconds fields are
                                ' strings, since the value is formatted text rather than a number.
                                Case "Degrees Minutes Seconds"
                                    vFieldIndex = pFields.FindField(sCalculateOption & "_Lon")
                                    If vFieldIndex = -1 Then
                                        pNewField = New Field
                                        pNewField.Name = sCalculateOption & "_Lon"
                                        pNewField.Type = esriFieldType.esriFieldTypeString
                                        pFields.AddField(pNewField)
                                    End If
                                    vFieldIndex = pFields.FindField(sCalculateOption & "_Lat")
                                    If vFieldIndex = -1 Then
                                        pNewField = New Field
                                        pNewField.Name = sCalculateOption & "_Lat"
                                        pNewField.Type = esriFieldType.esriFieldTypeString
                                        pFields.AddField(pNewField)
                                    End If

                            End Select
                            ' Index 5 is the derived output parameter; packing the edited clone
                            ' there exposes the new fields to the output schema.
                            pNewGPParameter = paramvalues.Element(5)
                            pTableName.Fields = pFields
                            pGPUtilities.PackGPValue(pOutputValue, pNewGPParameter)

                        End If

                    Case 3 'precision

                    Case 4 'use direction

                    Case 5 'output features

                End Select

            Next i

            Return pGPMessages
        Catch
            pGPMessages.AddError(2, "EH " & Err.Description & " Validate")
            Return pGPMessages
        End Try

    End Function

    ''' <summary>
    ''' Each parameter may arrive as a variable wrapper, so every position is unpacked before its
    ''' text or value is read.
    ''' </summary>
    Private Sub IGPFunction_Execute(ByVal paramvalues As ESRI.ArcGIS.esriSystem.IArray, ByVal trackcancel As ESRI.ArcGIS.esriSystem.ITrackCancel, ByVal envMgr As ESRI.ArcGIS.Geoprocessing.IGPEnvironmentManager, ByVal message As ESRI.ArcGIS.Geodatabase.IGPMessages) Implements ESRI.ArcGIS.Geoprocessing.IGPFunction.Execute
        Try
            Dim pFc As IFeatureClass = Nothing 'input polygon feature class
            Dim bUseDirection As Boolean
            Dim pBoolean As IGPBoolean
            Dim bCenter As Boolean
            Dim sOutputUnits As String
            Dim iPrecision As Integer
            Dim bReturn As Boolean
            ' Replaces the definitions array that Validate built with the run-time values.
            pArray = paramvalues
            Dim pgpParam As IGPParameter = pArray.Element(0)
            pGPValue = pgpParam.Value
            If TypeOf pGPValue Is IGPVariable Then
                pGPValue = pGPUtilities.UnpackGPValue(pGPValue)
            End If
            Dim pQueryFilter As IQueryFilter = Nothing
            ' Fills pFc with the layer's feature class; the query filter it also returns is not
            ' passed to the calculation.
            pGPUtilities.DecodeFeatureLayer(pGPValue, pFc, pQueryFilter)
            pgpParam = pArray.Element(1)
            pGPValue = pgpParam.Value
            If TypeOf pGPValue Is IGPVariable Then
                pGPValue = pGPUtilities.UnpackGPValue(pGPValue)
            End If
            ' Only the exact text "Label" (or any other non-blank, non-"Center" text) sets bCenter
            ' to True; blank and "Center" both give False.
            If Len(pGPValue.GetAsText) = 0 Then
                bCenter = False
            Else
                If pGPValue.GetAsText = "Center" Then
                    bCenter = False
                Else
                    bCenter = True
                End If
            End If
            pgpParam = pArray.Element(2)
            pGPValue = pgpParam.Value
            If TypeOf pGPValue Is IGPVariable Then
                pGPValue = pGPUtilities.UnpackGPValue(pGPValue)
            End If
            sOutputUnits = pGPValue.GetAsText
            ' Applies the same default as Validate when the units are left blank.
            If Len(sOutputUnits) = 0 Then sOutputUnits = "Dataset Units"
            pgpParam = pArray.Element(3)
            pGPValue = pgpParam.Value
            If TypeOf pGPValue Is IGPVariable Then
                pGPValue = pGPUtilities.UnpackGPValue(pGPValue)
            End If
            ' A blank precision defaults to 2 places; otherwise CInt rounds the text, e.g. "3.6"
            ' becomes 4.
            If Len(pGPValue.GetAsText) = 0 Then
                iPrecision = 2
            Else
                iPrecision = CInt(pGPValue.GetAsText)
            End If
            pgpParam = pArray.Element(4)
            pGPValue = pgpParam.Value
            If TypeOf pGPValue Is IGPVariable Then
                pGPValue = pGPUtilities.UnpackGPValue(pGPValue)
            End If
            ' Direct cast to the Boolean interface; a non-Boolean value here raises an exception
            ' that the Catch reports.
            pBoolean = pGPValue 'direction
            bUseDirection = pBoolean.Value()
            Dim pMessage As String = String.Empty
            ' Returns False on failure and fills pMessage with the reason, which is appended to
            ' the tool error.
            bReturn = LORBEVANFunctions.ET_PolygonCoordinates(pFc, bCenter, sOutputUnits, bUseDirection, iPrecision, pMessage)
            If bReturn = False Then
                message.AddError(2, "Error occured in Polygon Coordinates function " & pMessage)
                ' Leaving on failure means the error added above is the only message reported from
                ' this run.
                Exit Sub
            End If
        Catch
            ' Reports any unexpected exception as a tool error instead of letting it escape to the
            ' geoprocessing framework.
            message.AddError(2, "Polygon Coordinates error: " & Err.Description)
        End Try
    End Sub

#End Region

End Class

#End Region
