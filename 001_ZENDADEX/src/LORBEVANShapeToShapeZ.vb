' Defines a geoprocessing tool that gives an input feature layer a Z value from a numeric
' attribute field, optionally adding M. ParameterInfo fixes four parameters in order: input layer,
' output feature class, Z field and the add-M flag. Validate and Execute both address them by
' index, so that order must hold. Validate derives the output schema from the input layer's
' fields, with ET_ID added and HasZ set. Execute does not edit geometry itself: it handles an
' existing output, then passes a quoted command string to
' LORBEVAN_RunVELVONO.LORBEVAN_RunFunction. The fields pArray and pGPValue are shared between
' Validate and Execute.
Imports ESRI.ArcGIS.Geoprocessing
Imports ESRI.ArcGIS.Geodatabase
Imports ESRI.ArcGIS.esriSystem
Imports ESRI.ArcGIS.CatalogUI

Public Class LORBEVANShapeToShapeZ
    Implements IGPFunction, IGPToolBackground

#Region "Private Members"
    ''' <summary>
    ''' Holds the most recently unpacked parameter value, and each loop pass or read step overwrites
    ''' it. Validate's output branch clones it, so at that point it must hold the output parameter's
    ''' value.
    ''' </summary>
    Private pGPValue As IGPValue
    ''' <summary>
    ''' Validate fills this from ParameterInfo only while it is Nothing. Execute reassigns it to the
    ''' runtime parameter values, so Validate reads whatever array was stored last.
    ''' </summary>
    Private pArray As IArray
    Private pGPUtilities As GPUtilities = New GPUtilities
#End Region

#Region "IGPFunction Implementations"

    ReadOnly Property IGPFunction_DisplayName() As String Implements IGPFunction.DisplayName
        Get
            Return "Shape To ShapeZ"
        End Get
    End Property

    ReadOnly Property IGPFunction_FullName() As IName Implements IGPFunction.FullName
        Get
            Dim nCategory As Integer = 86
            ' The tool's IName comes from the shared utility, built from this category number.
            Dim pName As IName = LORBEVANUtils.CreateFunctionNames(nCategory)
            Return pName
        End Get
    End Property

    ReadOnly Property IGPFunction_HelpContext() As Integer Implements IGPFunction.HelpContext
        Get
            Return 1035
        End Get
    End Property

    ReadOnly Property IGPFunction_HelpFile() As String Implements IGPFunction.HelpFile
        Get
            ' The help file is found in the running application's directory, not beside the tool's
            ' metadata.
            Return My.Application.Info.DirectoryPath & "\ETGeoWizards.chm"
        End Get
    End Property

    ReadOnly Property IGPFunction_MetadataFile() As String Implements IGPFunction.MetadataFile
        Get
            Return "LORBEVANShapeToShapeZ.xml"
        End Get
    End Property

    ReadOnly Property IGPFunction_Name() As String Implements IGPFunction.Name
        Get
            Return "LORBEVANShapeToShapeZ"
        End Get
    End Property

    ReadOnly Property IGPFunction_DialogCLSID() As UID Implements IGPFunction.DialogCLSID
        Get
            ' Returning Nothing leaves the geoprocessing framework to use its default dialog.
            Return Nothing
        End Get
    End Property

    Function IGPFunction_GetRenderer(ByVal pParam As ESRI.ArcGIS.Geoprocessing.IGPParameter) As Object Implements IGPFunction.GetRenderer
        Return Nothing
    End Function

    Function IGPFunction_IsLicensed() As Boolean Implements IGPFunction.IsLicensed
        ' No license check is made; the tool always reports itself as licensed.
        Return True
    End Function

    Public Property CanRunInBackground() As Boolean Implements IGPToolBackground.CanRunInBackground
        Get
            ' Whether the tool may run in the background is decided by ET_AllowBackground on every
            ' read. The setter below discards any assigned value.
            Return ETCommon.ET_AllowBackground() '3/19
        End Get
        Set(ByVal Value As Boolean)

        End Set
    End Property

    ''' <summary>
    ''' A new array is built on every read. Its index order (0 input, 1 output, 2 Z field, 3 add M)
    ''' is what Validate and Execute rely on.
    ''' </summary>
    ReadOnly Property IGPFunction_ParameterInfo() As IArray Implements IGPFunction.ParameterInfo
        Get
            Dim pParamArray, pArray As IArray
            Dim pGPParam As IGPParameterEdit
            Dim pGPDF As IGPFieldDomain
            Dim pUID As UID = New UID

            Try

                ' This class identifier becomes the ControlCLSID of the Z field parameter below.
                pUID.Value = "{DA8EA070-AD53-11D5-A685-0008C711C8C1}"

                pArray = New Array

                pGPParam = New GPParameter                      '0
                pGPParam.DataType = New GPFeatureLayerType
                pGPParam.Value = New GPFeatureLayer
                pGPParam.Direction = esriGPParameterDirection.esriGPParameterDirectionInput
                pGPParam.DisplayName = "Input Dataset"
                pGPParam.Name = "input_dataset"
                pGPParam.Enabled = True
                pGPParam.ParameterType = esriGPParameterType.esriGPParameterTypeRequired
                pArray.Add(pGPParam)

                pGPParam = New GPParameter                      '1
                pGPParam.DataType = New DEFeatureClassType
                pGPParam.Value = New DEFeatureClass
                pGPParam.Direction = esriGPParameterDirection.esriGPParameterDirectionOutput
                pGPParam.DisplayName = "Output Feature Class"
                pGPParam.Enabled = True
                pGPParam.Name = "out_feature_class"
                pGPParam.ParameterType = esriGPParameterType.esriGPParameterTypeRequired
                pArray.Add(pGPParam)

                pGPParam = New GPParameter                      '2
                pGPParam.DataType = New FieldType
                ' The field domain limits the Z field to the four numeric types added here, so
                ' text or date fields cannot be picked.
                pGPDF = New GPFieldDomain
                pGPDF.AddType(esriFieldType.esriFieldTypeSmallInteger)
                pGPDF.AddType(esriFieldType.esriFieldTypeInteger)
                pGPDF.AddType(esriFieldType.esriFieldTypeSingle)
                pGPDF.AddType(esriFieldType.esriFieldTypeDouble)
                pGPParam.Domain = pGPDF
                pGPParam.Value = New Field
                pGPParam.Direction = esriGPParameterDirection.esriGPParameterDirectionInput
                pGPParam.DisplayName = "Z value field"
                pGPParam.Enabled = True
                ' The dependency name must equal parameter 0's Name, so that the field list is
                ' drawn from the chosen input layer.
                pGPParam.AddDependency("input_dataset")
                pGPParam.Name = "Z_value_field"
                pGPParam.ParameterType = esriGPParameterType.esriGPParameterTypeRequired
                pGPParam.ControlCLSID = pUID
                pArray.Add(pGPParam)

                pGPParam = New GPParameter                      '3
                pGPParam.DataType = New GPBooleanType
                pGPParam.Value = New GPBoolean
                pGPParam.Direction = esriGPParameterDirection.esriGPParameterDirectionInput
                pGPParam.DisplayName = "add M"
                pGPParam.Enabled = True
                pGPParam.Name = "add_M"
                ' Optional, but Execute still casts its value to IGPBoolean, relying on the
                ' GPBoolean object created here.
                pGPParam.ParameterType = esriGPParameterType.esriGPParameterTypeOptional
                pArray.Add(pGPParam)

                pParamArray = pArray

            Catch
                ' Any failure while building parameters yields Nothing rather than a partial
                ' array.
                pParamArray = Nothing
            End Try

            Return pParamArray

        End Get 'Parameter Info
    End Property

    Function IGPFunction_Validate(ByVal paramvalues As IArray, ByVal updateValues As Boolean, ByVal envMgr As IGPEnvironmentManager) As IGPMessages Implements IGPFunction.Validate

        Dim pMessages As IGPMessages = New GPMessages
        Dim pGPParameter As IGPParameter
        Dim pGPParameterE As IGPParameter
        Dim sFCName As String = String.Empty

        Try
            If pArray Is Nothing Then pArray = IGPFunction_ParameterInfo

            ' Standard validation runs first and returns messages indexed like the parameters. The
            ' loop below then only refines them.
            pMessages = pGPUtilities.InternalValidate(pArray, paramvalues, updateValues, True, envMgr)

            For i As Integer = 0 To pArray.Count - 1
                pGPParameter = CType(pArray.Element(i), IGPParameter)
                pGPParameterE = CType(paramvalues.Element(i), IGPParameter)
                pGPValue = pGPUtilities.UnpackGPValue(pGPParameterE)
                Dim pMessage As IGPMessage = pMessages.GetMessage(i)

                ' Empty parameters are skipped, so the output schema is derived only after an
                ' output path has been entered.
                If Not pGPValue.IsEmpty Then

                    If i = 0 Then  'input feat layer
                        If pGPUtilities.Exists(pGPValue) Then
                            Dim sLayerName As String = pGPValue.GetAsText
                            If sLayerName.Contains("%") Then sLayerName = ET_Utils.ET_DecodeVars(sLayerName) '4/10
                        End If
                    ElseIf i = 1 Then 'out dataset 
                        Dim sOFC As String = pGPValue.GetAsText
                        ' Paths containing "%" go through ET_DecodeVars before the datasource type
                        ' is detected.
                        If sOFC.Contains("%") Then sOFC = ET_Utils.ET_DecodeVars(sOFC) '7/15
                        Dim wType As String = ET_DatasourceTypeDetail(sOFC)   '3/19

                        ' An empty type string means nothing is derived and the output parameter
                        ' is left as entered.
                        If wType <> String.Empty Then
                            Dim ipGPValue00 As IGPValue
                            Dim pGPParameter00 As IGPParameter = paramvalues.Element(0) 'feat lyr
                            ipGPValue00 = pGPUtilities.UnpackGPValue(pGPParameter00)
                            Dim pDETable As IDETable = pGPUtilities.DecodeDETable(ipGPValue00)
                            ' Leaving the loop here also skips every later parameter, because the
                            ' schema cannot be built without the input table.
                            If pDETable Is Nothing Then Exit For
                            Dim ipDEFC As IDEFeatureClass = pDETable

                            Dim pClone As IClone
                            Dim pfieldsE As IFieldsEdit
                            Dim pfieldsE1 As IFieldsEdit
                            Dim pFieldEdit As IFieldEdit

                            pfieldsE = pDETable.Fields
                            pClone = pfieldsE
                            ' The fields are cloned so that renaming or adding fields for the
                            ' output leaves the input layer's schema unchanged.
                            pfieldsE1 = pClone.Clone

                            Dim pFlds1 As IFields = Nothing

                            If wType = "Shapefile" Then
                                ' Shapefile output gets its field list converted by
                                ' ET_ConvertToDbfFields2.
                                pFlds1 = UsedInGP.ET_ConvertToDbfFields2(pfieldsE1, Nothing)

                            ElseIf wType = "PGDB" Or wType = "FGDB" Then
                                Dim bOverwrite As Boolean = True
                                ' bOverwrite is checked after the call. An error is raised only
                                ' when the class exists and bOverwrite has come back False.
                                If ET_DoesPGDBFeatureClassExist(sOFC, bOverwrite) Then
                                    If Not bOverwrite Then
                                        pMessages.ReplaceError(i, 2, pGPParameter.DisplayName & " Cannot use the name specified. Please set a different name for the output.")
                                        Exit For
                                    End If
                                End If
                                pFlds1 = UsedInGP.ET_ConvertToPGDBFields2(pfieldsE1)

                            Else
                                ' Any type other than Shapefile, PGDB or FGDB is rejected on the
                                ' output parameter.
                                pMessages.ReplaceError(i, 2, pGPParameter.DisplayName & " Unsupported output workspace")
                                Exit For
                            End If

                            ' The converted list is used only if a conversion returned one;
                            ' otherwise the plain clone is kept.
                            If pFlds1 IsNot Nothing Then pfieldsE1 = pFlds1
                            ' FindField returns -1 when the field is absent, so ET_ID is added
                            ' only once even on repeated validation.
                            Dim lFoundIdx As Long = pfieldsE1.FindField("ET_ID")
                            If lFoundIdx = -1 Then
                                pFieldEdit = New Field
                                pFieldEdit.Name = "ET_ID"
                                pFieldEdit.Type = esriFieldType.esriFieldTypeInteger
                                pfieldsE1.AddField(pFieldEdit)
                            End If

                            'add Z to the output feature class
                            pClone = pGPValue
                            ' The output value is cloned before editing. The derived schema takes
                            ' the input's shape type, and HasZ is forced True whatever the input
                            ' has.
                            Dim ipGPValue3 As IGPValue = pClone.Clone
                            Dim ipDEFCOut As IDEFeatureClass = ipGPValue3
                            ipDEFCOut.ShapeType = ipDEFC.ShapeType
                            ipDEFCOut.HasZ = True

                            pDETable = ipDEFCOut
                            pDETable.Fields = pfieldsE1
                            ipGPValue3 = pDETable

                            ' Packing writes the derived feature class back into the output
                            ' parameter, so its fields and Z flag show to later tools in a model.
                            pGPUtilities.PackGPValue(ipGPValue3, pGPParameterE)
                        End If
                    ElseIf i = 2 Then
                    End If
                End If
            Next

            IGPFunction_Validate = pMessages

        Catch ex As Exception
            ' Exceptions do not propagate; they become an error message prefixed "EH" and returned
            ' with the other messages.
            pMessages.AddError(2, "EH " & Err.Description & " Validate")
            IGPFunction_Validate = pMessages
        End Try
    End Function

    Sub IGPFunction_Execute(ByVal paramvalues As IArray, ByVal trackcancel As ITrackCancel, _
    ByVal envMgr As IGPEnvironmentManager, ByVal message As IGPMessages) Implements IGPFunction.Execute

        Dim pFC As IFeatureClass = Nothing

        Try

            pArray = paramvalues
            Dim pGPParam As IGPParameter = pArray.Element(0) 'in dataset
            pGPValue = pGPParam.Value
            ' Values arriving as model variables are unpacked before use; each of the four reads
            ' below repeats this.
            If TypeOf pGPValue Is IGPVariable Then pGPValue = pGPUtilities.UnpackGPValue(pGPValue)
            ' pFC is filled by DecodeFeatureLayer, and its dataset path is what is handed to the
            ' external function.
            pGPUtilities.DecodeFeatureLayer(pGPValue, pFC, Nothing)

            pGPParam = pArray.Element(1)    'output feat class
            pGPValue = pGPParam.Value
            If TypeOf pGPValue Is IGPVariable Then pGPValue = pGPUtilities.UnpackGPValue(pGPValue)
            Dim outFC As String = pGPValue.GetAsText

            Dim pGeoProcessorSettings As IGeoProcessorSettings = envMgr

            ' An existing output is deleted only if the environment's OverwriteOutput is on;
            ' otherwise Execute stops with an error before any work.
            If pGPUtilities.Exists(pGPValue) Then
                If pGeoProcessorSettings.OverwriteOutput = True Then
                    message.AddWarning(outFC & " exists. It will be overwritten")
                    pGPUtilities.Delete(pGPValue)
                Else
                    message.AddError(2, outFC & " exists. If you want to overwrite output, please change the setting in Geoprocessing Options")
                    Exit Sub
                End If
            End If

            pGPParam = pArray.Element(2)  'value field to use
            pGPValue = pGPParam.Value
            If TypeOf pGPValue Is IGPVariable Then pGPValue = pGPUtilities.UnpackGPValue(pGPValue)
            Dim ifld As String = pGPValue.GetAsText

            pGPParam = pArray.Element(3)  'add M
            pGPValue = pGPParam.Value
            If TypeOf pGPValue Is IGPVariable Then pGPValue = pGPUtilities.UnpackGPValue(pGPValue)
            Dim pGPBoolean As IGPBoolean = pGPValue
            Dim dAddM As Boolean = pGPBoolean.Value

            Dim sErr As String = "Check log file for details."

            ' For input C:\d\a.shp, output C:\d\b.shp, field Elev and add M checked, the string
            ' is: ShapeToShapeZ "C:\d\a.shp" "C:\d\b.shp" "Elev" True. The quotes keep paths with
            ' spaces as single tokens, and Boolean.ToString gives True or False.
            Dim nm As String = "ShapeToShapeZ"
            Dim inPath As String = """" & ET_GetDatasetPath(pFC) & """"
            Dim outFCC As String = """" & outFC & """"
            ifld = """" & ifld & """"
            Dim cString As String = nm & " " & inPath & " " & outFCC & " " & ifld & " " & dAddM.ToString

            ' Only a success flag comes back; details of a failure are expected in the log that
            ' the error message points to.
            Dim bSuccess As Boolean = LORBEVAN_RunVELVONO.LORBEVAN_RunFunction(cString)
            If bSuccess = False Then
                message.AddError(2, "Error occured in " & nm & sErr)
            End If

        Catch
            ' Any exception becomes a tool error message instead of being rethrown to the
            ' framework.
            message.AddError(2, "Shape To ShapeZ error: " & Err.Description)
        End Try
    End Sub


#End Region


End Class
