' ********************************************************
' * ---> Geoprocessor function: LORBEVANConnectToClosestPoint
Imports System
Imports ESRI.ArcGIS.esriSystem
Imports ESRI.ArcGIS.Geoprocessing
Imports ESRI.ArcGIS.Geodatabase
Imports ESRI.ArcGIS.Geometry

''' <summary>
''' Toolbox tool that links each point of a point layer to its closest neighbour. Validate describes
''' the polyline output schema, and Execute builds a space-separated command line and hands the work
''' to LORBEVAN_RunFunction.
''' </summary>
Public Class LORBEVANConnectToClosestPoint
    Implements IGPFunction
    Implements IGPToolBackground

    'The member variables holding information that needs to be set in the constructor and returned
    'from the properties.
    Dim pGPValue As IGPValue
    ''' <summary>
    ''' Holds the parameter template that Validate reads from; Validate fills it from ParameterInfo,
    ''' but Execute replaces it with the runtime parameter values, so any Validate call after a run
    ''' reads those instead.
    ''' </summary>
    Dim pArray As IArray
    ''' <summary>
    ''' One GPUtilities instance is shared by Validate and Execute for validating, unpacking,
    ''' packing, existence checks and deletion.
    ''' </summary>
    Dim pGPUtilities As GPUtilities = New GPUtilitiesClass

    'Background geoprocessing
    Public Property CanRunInBackground() As Boolean Implements IGPToolBackground.CanRunInBackground
        Get
            ' The value comes from ET_AllowBackground on each read, and the setter ignores any
            ' assignment.
            CanRunInBackground = ET_AllowBackground()
        End Get
        Set(ByVal value As Boolean)
            'Do nothing for now
        End Set
    End Property

    'This is the name which goes in the toolbox
    Private ReadOnly Property IGPFunction_DisplayName() As String Implements IGPFunction.DisplayName
        Get
            Return "Connect To Closest Point"
        End Get
    End Property

    'This is a unique identifier and will determine where the tool is placed in the toolbox
    Private ReadOnly Property IGPFunction_FullName() As ESRI.ArcGIS.esriSystem.IName Implements IGPFunction.FullName
        Get
            ' The number is passed to CreateFunctionNames; if two tools share a number, their
            ' toolbox names are built from the same input.
            Dim nameNumber As Integer = 140 'If you decide to add/insert a function, make this number unique from others
            Return LORBEVANUtils.CreateFunctionNames(nameNumber)
        End Get
    End Property

    'This property allows you to open a specific help file to messages/warnings/errors
    Private ReadOnly Property IGPFunction_HelpContext() As Integer Implements IGPFunction.HelpContext
        Get
            ' The topic id within the help file named by IGPFunction_HelpFile.
            Return 1500
        End Get
    End Property

    'The standard .chm file that handles warnings is placed in the same location as the .dll
    Private ReadOnly Property IGPFunction_HelpFile() As String Implements IGPFunction.HelpFile
        Get
            ' The help file is looked up in the folder the running assembly was loaded from, not
            ' the current directory.
            Return My.Application.Info.DirectoryPath + "\ETGeoWizards.chm"
        End Get
    End Property

    'This property allows you to set a metadata .xml to display at 10.1 or higher.
    'Please look up the metadata schema for the items to include in the xml
    Private ReadOnly Property IGPFunction_MetadataFile() As String Implements IGPFunction.MetadataFile
        Get
            ' A bare file name with no folder.
            Return "LORBEVANConnectToClosestPoint.xml"
        End Get
    End Property

    'This is the tool name that is stored in the database
    Private ReadOnly Property IGPFunction_Name() As String Implements IGPFunction.Name
        Get
            Return "LORBEVANConnectToClosestPoint"
        End Get
    End Property

    'This will typically be Nothing. 
    'This is to have a custom dialog appear instead of the default tool interface
    Private ReadOnly Property IGPFunction_DialogCLSID() As ESRI.ArcGIS.esriSystem.UID Implements IGPFunction.DialogCLSID
        Get
            IGPFunction_DialogCLSID = Nothing
        End Get
    End Property

    ''' <summary>
    ''' No custom renderer is supplied for any parameter.
    ''' </summary>
    Private Function IGPFunction_GetRenderer(ByVal pParam As IGPParameter) As Object Implements IGPFunction.GetRenderer
        Return Nothing
    End Function

    'Determine if the current user is licensed to run all or a part of this function.
    Private Function IGPFunction_IsLicensed() As Boolean Implements IGPFunction.IsLicensed
        ' No license check is made, so every user can run the tool.
        Return True
    End Function

    'This will determine the entries in the ParameterInfo array and the order in which they will appear
    Private ReadOnly Property IGPFunction_ParameterInfo() As ESRI.ArcGIS.esriSystem.IArray Implements IGPFunction.ParameterInfo
        Get
            ' Any failure while building the list returns Nothing instead of a partial array.
            Try
                Dim array As IArray = New ESRI.ArcGIS.esriSystem.Array
                Dim parameter As IGPParameterEdit
                Dim domain As IGPFeatureClassDomain

                ' Parameter 0: the domain admits only point geometry, so layers of other shapes
                ' are rejected by the framework.
                parameter = New GPParameter
                domain = New GPFeatureClassDomain
                domain.AddType(esriGeometryType.esriGeometryPoint)
                parameter.DataType = New GPFeatureLayerType
                parameter.Domain = domain
                parameter.Value = New GPFeatureLayer
                parameter.Direction = esriGPParameterDirection.esriGPParameterDirectionInput
                parameter.DisplayName = "Input Dataset"
                parameter.Name = "input_dataset"
                parameter.Enabled = True
                parameter.ParameterType = esriGPParameterType.esriGPParameterTypeRequired
                array.Add(parameter)


                ' Parameter 1: the output gets no domain here; its polyline shape and fields are
                ' set in Validate.
                parameter = New GPParameter
                parameter.DataType = New DEFeatureClassType
                parameter.Value = New DEFeatureClass
                parameter.Direction = esriGPParameterDirection.esriGPParameterDirectionOutput
                parameter.DisplayName = "Output Feature Class"
                parameter.Name = "out_feature_class"
                parameter.Enabled = True
                parameter.ParameterType = esriGPParameterType.esriGPParameterTypeRequired
                array.Add(parameter)

                ' Parameter 2: a double in the input's spatial reference units; Validate rejects
                ' negatives but lets zero through.
                parameter = New GPParameter
                parameter.DataType = New GPDoubleType
                parameter.Value = New GPDouble
                parameter.Direction = esriGPParameterDirection.esriGPParameterDirectionInput
                parameter.DisplayName = "Cut Off distance (in the units of the spatial reference of the input dataset)"
                parameter.Enabled = True
                parameter.Name = "cutt_off"
                parameter.ParameterType = esriGPParameterType.esriGPParameterTypeRequired
                array.Add(parameter)

                ' Parameter 3 is optional, yet Execute reads it as an IGPBoolean without checking
                ' whether it is empty.
                parameter = New GPParameter
                parameter.DataType = New GPBooleanType
                parameter.Value = New GPBoolean
                parameter.Direction = esriGPParameterDirection.esriGPParameterDirectionInput
                parameter.DisplayName = "Add duplicate links"
                parameter.Enabled = True
                parameter.Name = "add_duplicate_links"
                parameter.ParameterType = esriGPParameterType.esriGPParameterTypeOptional
                array.Add(parameter)

                Return array
            Catch
                Return Nothing
            End Try
        End Get
    End Property

    'This is where the parameters are validated
    Private Function IGPFunction_Validate(ByVal paramvalues As ESRI.ArcGIS.esriSystem.IArray, ByVal updateValues As Boolean, ByVal envMgr As IGPEnvironmentManager) As IGPMessages Implements IGPFunction.Validate
        Dim gpMessages As IGPMessages = New GPMessages
        Try

            ' The template is built only once, on the first call.
            If pArray Is Nothing Then pArray = IGPFunction_ParameterInfo
            ' The loop below indexes these messages by parameter position, so it relies on one
            ' message per parameter in ParameterInfo order.
            gpMessages = pGPUtilities.InternalValidate(pArray, paramvalues, updateValues, True, envMgr)

            Dim pGPParameter As IGPParameter
            Dim pinGPParameter As IGPParameter
            Dim gpMessage As IGPMessage

            Dim InputParameter As String
            Dim OutputParameter As String

            'For other variables
            Dim lpField As Long
            Dim i As Integer


            ' Template and incoming values are walked in lockstep, so parameter indexes 0 to 3
            ' must match the order in ParameterInfo.
            For i = 0 To pArray.Count - 1
                pGPParameter = pArray.Element(i)
                pinGPParameter = paramvalues.Element(i)
                ' What is the incoming met value for this parameter?
                pGPValue = pGPUtilities.UnpackGPValue(pinGPParameter)

                gpMessage = gpMessages.GetMessage(i)
                ' Empty parameters are skipped, so nothing is checked until the user fills a
                ' value.
                If Not pGPValue.IsEmpty Then
                    If i = 0 Then  'Input Dataset
                        ' Only an existing input is read as text; the "%" check decodes variables
                        ' through ET_DecodeVars.
                        If pGPUtilities.Exists(pGPValue) Then
                            InputParameter = pGPValue.GetAsText
                            If InputParameter.Contains("%") Then InputParameter = ET_Utils.ET_DecodeVars(InputParameter)

                        End If
                    ElseIf i = 1 Then 'Output Feature Class

                        OutputParameter = pGPValue.GetAsText
                        If OutputParameter.Contains("%") Then OutputParameter = ET_Utils.ET_DecodeVars(OutputParameter)
                        Dim OutType As String
                        ' The output schema is described only when ET_DatasourceTypeDetail returns
                        ' a non-empty type for the output path.
                        OutType = UsedInGP.ET_DatasourceTypeDetail(OutputParameter)
                        If OutType <> System.String.Empty Then
                            Dim cGPString As IClone
                            Dim pFields As IFieldsEdit
                            Dim pGPV As IGPValue
                            Dim ipGPFeatureClass As IDEFeatureClass
                            Dim ipDETable As IDETable
                            ' pFields starts empty, so each FindField below returns -1 and all
                            ' five fields are added in this order: Shape, ET_ID, ET_From, ET_To,
                            ' ET_Dist.
                            pFields = New Fields
                            lpField = pFields.FindField("Shape")
                            If lpField = -1 Then
                                Dim fShapeField As IFieldEdit
                                fShapeField = New ESRI.ArcGIS.Geodatabase.Field
                                fShapeField.Name = "Shape"
                                fShapeField.Type = esriFieldType.esriFieldTypeGeometry
                                pFields.AddField(fShapeField)
                            End If

                            ' ET_ID, ET_From and ET_To are integer fields; ET_Dist below is a
                            ' double.
                            lpField = pFields.FindField("ET_ID")
                            If lpField = -1 Then
                                Dim fShapeField As IFieldEdit
                                fShapeField = New ESRI.ArcGIS.Geodatabase.Field
                                fShapeField.Name = "ET_ID"
                                fShapeField.Type = esriFieldType.esriFieldTypeInteger
                                pFields.AddField(fShapeField)
                            End If

                            lpField = pFields.FindField("ET_From")
                            If lpField = -1 Then
                                Dim fShapeField As IFieldEdit
                                fShapeField = New ESRI.ArcGIS.Geodatabase.Field
                                fShapeField.Name = "ET_From"
                                fShapeField.Type = esriFieldType.esriFieldTypeInteger
                                pFields.AddField(fShapeField)
                            End If

                            lpField = pFields.FindField("ET_To")
                            If lpField = -1 Then
                                Dim fShapeField As IFieldEdit
                                fShapeField = New ESRI.ArcGIS.Geodatabase.Field
                                fShapeField.Name = "ET_To"
                                fShapeField.Type = esriFieldType.esriFieldTypeInteger
                                pFields.AddField(fShapeField)
                            End If

                            lpField = pFields.FindField("ET_Dist")
                            If lpField = -1 Then
                                Dim fShapeField As IFieldEdit
                                fShapeField = New ESRI.ArcGIS.Geodatabase.Field
                                fShapeField.Name = "ET_Dist"
                                fShapeField.Type = esriFieldType.esriFieldTypeDouble
                                pFields.AddField(fShapeField)
                            End If

                            ' The value is cloned so that the edits are made on a copy rather than
                            ' on the value held by the parameter.
                            cGPString = pGPValue
                            pGPV = cGPString.Clone
                            ipGPFeatureClass = pGPV
                            ' Output features are lines even though the input is points, because
                            ' each record joins two points.
                            ipGPFeatureClass.ShapeType = esriGeometryType.esriGeometryPolyline
                            ipDETable = ipGPFeatureClass
                            ipDETable.Fields = pFields
                            pGPV = ipDETable
                            ' Writes the edited copy back into the incoming parameter, so the
                            ' output parameter carries the polyline type and the five fields.
                            pGPUtilities.PackGPValue(pGPV, pinGPParameter)
                        End If
                    ElseIf i = 2 Then 'Cut Off
                        ' The text is converted implicitly to a number: "-5" raises the error and
                        ' "0" passes, while non-numeric text throws and is reported by the Catch
                        ' below.
                        If pGPValue.GetAsText < 0 Then
                            ' Replaces the message at this parameter's index with an error of code
                            ' 2, keeping the message list aligned with the parameters.
                            gpMessages.ReplaceError(i, 2, pGPParameter.DisplayName & ":  Negative values are not allowed!")
                        End If
                    End If
                End If

            Next

            Return gpMessages

        Catch
            ' Any exception ends the loop early, and the error is appended to whatever messages
            ' were already gathered.
            gpMessages.AddError(2, "EH " & Err.Description & " Validate")

            Return gpMessages

        End Try
    End Function

    'This is where you do the work
    Private Sub IGPFunction_Execute(ByVal paramvalues As ESRI.ArcGIS.esriSystem.IArray, ByVal trackcancel As ESRI.ArcGIS.esriSystem.ITrackCancel, ByVal envMgr As IGPEnvironmentManager, ByVal message As IGPMessages) Implements IGPFunction.Execute

        Dim pInFC As IFeatureClass = Nothing
        Try

            Dim pOutFC As String

            Dim bolAdd As Boolean

            Dim dCutOff As Double

            ' From here on pArray holds the runtime values, and Validate will reuse them as its
            ' template.
            pArray = paramvalues
            Dim pGPParameter As IGPParameter

            pGPParameter = pArray.Element(0)
            pGPValue = pGPParameter.Value
            ' Model variables wrap their value, so they are unpacked before the value is read; the
            ' same step repeats for each parameter.
            If TypeOf pGPValue Is IGPVariable Then
                pGPValue = pGPUtilities.UnpackGPValue(pGPValue)
            End If

            Dim pGPVal As IGPValue
            Dim pQueryFilter As IQueryFilter = Nothing

            ' DecodeFeatureLayer fills pInFC by reference from the layer value; pInFC is later
            ' turned back into a path for the command line.
            pGPUtilities.DecodeFeatureLayer(pGPValue, pInFC, pQueryFilter)


            pGPParameter = pArray.Element(1)
            pGPValue = pGPParameter.Value
            If TypeOf pGPValue Is IGPVariable Then
                pGPValue = pGPUtilities.UnpackGPValue(pGPValue)
            End If
            pOutFC = pGPValue.GetAsText

            Dim pGPSettings As IGeoProcessorSettings
            pGPSettings = envMgr
            ' An existing output is deleted only when the overwrite setting allows it; otherwise
            ' the tool reports an error and returns before anything runs.
            If pGPUtilities.Exists(pGPValue) Then
                If pGPSettings.OverwriteOutput Then
                    message.AddWarning(pOutFC & " exists. It will be overwritten")
                    pGPUtilities.Delete(pGPValue)
                Else
                    message.AddError(2, pOutFC & " exists. If you want to overwrite output, please change the setting in Geoprocessing Options")
                    Return
                End If
            End If

            pGPParameter = pArray.Element(2)
            pGPValue = pGPParameter.Value
            If TypeOf pGPValue Is IGPVariable Then
                pGPValue = pGPUtilities.UnpackGPValue(pGPValue)
            End If
            ' The text is converted implicitly, so a non-numeric value throws and ends up in the
            ' Catch.
            dCutOff = pGPValue.GetAsText

            pGPParameter = pArray.Element(3)
            pGPValue = pGPParameter.Value
            If TypeOf pGPValue Is IGPVariable Then
                pGPValue = pGPUtilities.UnpackGPValue(pGPValue)
            End If
            pGPVal = pGPValue
            ' The cast fails if the value is not an IGPBoolean, which is also reported through the
            ' Catch.
            bolAdd = CType(pGPVal, IGPBoolean).Value

            Dim brunval As Boolean

            Dim sParamline As String
            Dim sFunctionName, sInputFC, sOutputFC As String
            Dim sCheck As String = "Check log file for details."
            sFunctionName = "ConnectToClosestPoint"
            ' Both paths are wrapped in double quotes so that spaces inside a path do not split it
            ' into separate arguments.
            sInputFC = """" & ET_GetDatasetPath(pInFC) & """"
            sOutputFC = """" & pOutFC & """"

            ' For example, with an input path in_pts, an output path out_links, a cut-off of 25.5
            ' and duplicates on, the line becomes ConnectToClosestPoint "in_pts" "out_links" 25.5
            ' True, with the number and Boolean written as text.
            sParamline = sFunctionName & " " & sInputFC & " " & sOutputFC & " " & dCutOff & " " & bolAdd

            ' A False return from LORBEVAN_RunFunction is the only failure signal; it is turned
            ' into an error message and not an exception.
            brunval = LORBEVAN_RunFunction(sParamline)
            If Not brunval Then message.AddError(2, "Error occured in " & sFunctionName & sCheck)

        Catch
            ' Any exception in Execute, including failed conversions or casts above, becomes an
            ' error message of code 2 and is not rethrown.
            message.AddError(2, "Create Centerlines error: " & Err.Description)

        End Try

    End Sub
End Class
