' Wraps an external polyline renoding command as an ArcGIS geoprocessing tool with one polyline
' layer input and two output feature classes. ParameterInfo builds the three parameter
' definitions. Validate fetches and caches them in pArray, then rewrites the two output values so
' the dialog sees a point nodes schema and a polyline schema that carries the input fields plus
' node and part fields. Execute reads the same three positions, clears existing outputs only when
' overwriting is allowed, and passes a quoted command line to
' LORBEVAN_RunVELVONO.LORBEVAN_RunFunction. Positions 0, 1 and 2 mean the same parameter in all
' three methods, so any reordering must be matched in each.
Imports System
Imports System.Windows.Forms
Imports System.Runtime.InteropServices
Imports System.Runtime.InteropServices.Marshal
Imports ESRI.ArcGIS
Imports ESRI.ArcGIS.CatalogUI
Imports ESRI.ArcGIS.esriSystem
Imports ESRI.ArcGIS.ADF
Imports ESRI.ArcGIS.Geodatabase
Imports ESRI.ArcGIS.Geometry
Imports ESRI.ArcGIS.Geoprocessing
Imports System.IO

''' <summary>
''' A geoprocessing function that the framework drives through IGPFunction and IGPToolBackground. It
''' keeps its working state in the fields below between calls.
''' </summary>
Public Class LORBEVANRenode
    Implements IGPFunction
    Implements IGPToolBackground

    ''' <summary>
    ''' Scratch holder for whichever parameter value is being read. Validate and Execute overwrite
    ''' it on every step.
    ''' </summary>
    Private pGPValue As IGPValue
    ''' <summary>
    ''' Holds the parameter definitions once Validate has fetched them. Execute replaces it with the
    ''' runtime parameter values.
    ''' </summary>
    Private pArray As IArray
    ''' <summary>
    ''' One GPUtilities instance handles all unpacking, packing, existence checks and deletes for
    ''' the tool.
    ''' </summary>
    Private pGPUtilities As GPUtilities

    ''' <summary>
    ''' The constructor only creates the utilities object, so every other member can use
    ''' pGPUtilities without a null check.
    ''' </summary>
    Public Sub New()
        pGPUtilities = New GPUtilities

    End Sub
    ''' <summary>
    ''' The answer comes from the shared ET_AllowBackground helper, and the setter ignores any value
    ''' assigned to it.
    ''' </summary>
    Public Property CanRunInBackground() As Boolean Implements IGPToolBackground.CanRunInBackground
        Get
            Return ET_AllowBackground()
        End Get
        Set(ByVal value As Boolean)
        End Set
    End Property

#Region "IGPFunction Members"
    Private ReadOnly Property IGPFunction_DisplayName() As String Implements IGPFunction.DisplayName
        Get
            Return "Renode Polylines"
        End Get
    End Property

    Private ReadOnly Property IGPFunction_FullName() As IName Implements IGPFunction.FullName
        Get
            ' The name object comes from the shared CreateFunctionNames helper, called with a
            ' fixed argument for this tool.
            Return CreateFunctionNames(56)
        End Get
    End Property

    Private ReadOnly Property IGPFunction_HelpContext() As Integer Implements IGPFunction.HelpContext
        Get
            Return 1111
        End Get
    End Property

    Private ReadOnly Property IGPFunction_HelpFile() As String Implements IGPFunction.HelpFile
        Get
            ' The help file is looked up in the directory of the running application.
            Return My.Application.Info.DirectoryPath & "\ETGeoWizards.chm"
        End Get
    End Property

    Private ReadOnly Property IGPFunction_MetadataFile() As String Implements IGPFunction.MetadataFile
        Get
            Return "LORBEVANRenode.xml"
        End Get
    End Property

    Private ReadOnly Property IGPFunction_Name() As String Implements IGPFunction.Name
        Get
            Return "LORBEVANRenode"
        End Get
    End Property

    Private ReadOnly Property IGPFunction_DialogCLSID() As UID Implements IGPFunction.DialogCLSID
        Get
            ' Returning Nothing leaves the framework to show its standard tool dialog.
            Return Nothing
        End Get
    End Property

    Private Function IGPFunction_GetRenderer(ByVal pParam As IGPParameter) As Object Implements IGPFunction.GetRenderer
        Return Nothing
    End Function

    Private Function IGPFunction_IsLicensed() As Boolean Implements IGPFunction.IsLicensed
        ' The tool reports itself as licensed in every case.
        Return True
    End Function

    ''' <summary>
    ''' Builds a new array on every call, in the order input, nodes output, renoded output. Validate
    ''' and Execute read parameters by these positions. Any exception makes the property return
    ''' Nothing.
    ''' </summary>
    Private ReadOnly Property IGPFunction_ParameterInfo() As IArray Implements IGPFunction.ParameterInfo
        Get
            Try
                Dim pParamArr As IArray = New ESRI.ArcGIS.esriSystem.Array

                'input polylines
                Dim pParam As IGPParameterEdit = New GPParameter
                ' The domain limits the input layer to polyline geometry.
                Dim pFClassDom As IGPFeatureClassDomain = New GPFeatureClassDomain
                pFClassDom.AddType(esriGeometryType.esriGeometryPolyline)

                pParam.DataType = New GPFeatureLayerType

                pParam.Domain = pFClassDom
                pParam.Value = New GPFeatureLayer
                pParam.Direction = esriGPParameterDirection.esriGPParameterDirectionInput
                pParam.DisplayName = "Input Dataset"
                pParam.Name = "input_dataset"
                pParam.Enabled = True
                pParam.ParameterType = esriGPParameterType.esriGPParameterTypeRequired
                pParamArr.Add(pParam)

                'Output feature class
                pParam = New GPParameter
                ' The nodes output starts as an empty feature class value. Validate later gives it
                ' a point shape type and its fields.
                pParam.DataType = New DEFeatureClassType
                pParam.Value = New DEFeatureClass
                pParam.Direction = esriGPParameterDirection.esriGPParameterDirectionOutput
                pParam.DisplayName = "Nodes Feature Class"
                pParam.Enabled = True
                pParam.Name = "nodes_feature_class"
                pParam.ParameterType = esriGPParameterType.esriGPParameterTypeRequired
                pParamArr.Add(pParam)


                'Output feature class
                pParam = New GPParameter
                ' The renoded output also starts empty. Validate fills in its polyline shape type
                ' and the copied input fields.
                pParam.DataType = New DEFeatureClassType
                pParam.Value = New DEFeatureClass
                pParam.Direction = esriGPParameterDirection.esriGPParameterDirectionOutput
                pParam.DisplayName = "Renoded Dataset"
                pParam.Enabled = True
                pParam.Name = "Renoded_Dataset"
                pParam.ParameterType = esriGPParameterType.esriGPParameterTypeRequired
                pParamArr.Add(pParam)

                Return pParamArr
            Catch
                Return Nothing
            End Try
        End Get
    End Property

    ''' <summary>
    ''' Runs the framework's default checks first, then adjusts the output parameter values in place
    ''' so that downstream tools can see their schemas. It returns the message list with one entry
    ''' per parameter.
    ''' </summary>
    Private Function IGPFunction_Validate(ByVal paramvalues As IArray, ByVal updateValues As Boolean, ByVal envMgr As IGPEnvironmentManager) As IGPMessages Implements IGPFunction.Validate
        Dim pFC As IFeatureClass = Nothing
        Dim pMessages As IGPMessages = New GPMessages
        'Get the default validation messages
        Try
            ' The definitions are fetched once and reused on later Validate calls.
            If pArray Is Nothing Then
                pArray = Me.IGPFunction_ParameterInfo
            End If
            ' InternalValidate returns one message per parameter, which is why GetMessage(i) and
            ' ReplaceError(i, ...) refer to parameter i.
            pMessages = pGPUtilities.InternalValidate(pArray, paramvalues, updateValues, True, envMgr)
            Dim i As Integer
            For i = 0 To pArray.Count - 1
                Dim pParam As IGPParameter = pArray.Element(i)
                Dim pValueParam As IGPParameter = paramvalues.Element(i)
                pGPValue = pGPUtilities.UnpackGPValue(pValueParam)
                Dim pMessage As IGPMessage = pMessages.GetMessage(i)
                ' Unset values are skipped, so no schema is written for an output that has not
                ' been named yet.
                If Not pGPValue.IsEmpty Then
                    If i = 0 Then
                        Dim pWrk As String
                        If pGPUtilities.Exists(pGPValue) Then
                            pWrk = pGPValue.GetAsText
                            If pWrk.Contains("%") Then
                                pWrk = ET_DecodeVars(pWrk)
                            End If
                        End If
                    ElseIf i = 1 Then
                        Dim sOut As String = pGPValue.GetAsText
                        If sOut.Contains("%") Then
                            sOut = ET_DecodeVars(sOut)
                        End If
                        ' An empty result from ET_DatasourceTypeDetail leaves the output value
                        ' unchanged.
                        Dim strType As String = ET_DatasourceTypeDetail(sOut)
                        If Not strType = String.Empty Then
                            '------------------------------------------------------------
                            'Set schema for dBase, Shape, PGDB, FGDB output feature class
                            '------------------------------------------------------------
                            Dim lCount As Long

                            Dim pDTable As IDETable
                            Dim pFields As IFields
                            Dim pFieldsEdit As IFieldsEdit
                            Dim pDEFClass As IDEFeatureClass
                            Dim pFldEdit As IFieldEdit
                            Dim pDEFCLone As IClone
                            Dim pDEF As IGPValue
                            ' Because this Fields collection is new and empty, each FindField
                            ' below returns -1. As a result Shape, ET_Valency and ET_Type are
                            ' always added.
                            pFields = New Fields
                            pFieldsEdit = pFields
                            lCount = pFieldsEdit.FindField("Shape")
                            If lCount = -1 Then
                                pFldEdit = New Field
                                pFldEdit.Name = "Shape"
                                pFldEdit.Type = esriFieldType.esriFieldTypeGeometry
                                pFieldsEdit.AddField(pFldEdit)
                            End If

                            lCount = pFieldsEdit.FindField("ET_Valency")
                            If lCount = -1 Then
                                pFldEdit = New Field
                                pFldEdit.Name = "ET_Valency"
                                pFldEdit.Type = esriFieldType.esriFieldTypeInteger
                                pFieldsEdit.AddField(pFldEdit)
                            End If
                            lCount = pFieldsEdit.FindField("ET_Type")
                            If lCount = -1 Then
                                pFldEdit = New Field
                                pFldEdit.Name = "ET_Type"
                                pFldEdit.Type = esriFieldType.esriFieldTypeString
                                pFieldsEdit.AddField(pFldEdit)
                            End If
                            ' The value is cloned and the clone is edited. Only the edited clone
                            ' is packed back into the parameter at the end.
                            pDEFCLone = CType(pGPValue, IClone)
                            pDEF = CType(pDEFCLone.Clone, IGPValue)
                            pDEFClass = CType(pDEF, IDEFeatureClass)
                            ' Nodes are points, whatever geometry the input layer has.
                            pDEFClass.ShapeType = esriGeometryType.esriGeometryPoint
                            pDTable = CType(pDEFClass, IDETable)
                            pDTable.Fields = pFields
                            pDEF = CType(pDTable, IGPValue)
                            ' PackGPValue stores the described feature class in the parameter, so
                            ' the dialog and chained tools see the point schema before the tool
                            ' runs.
                            pGPUtilities.PackGPValue(pDEF, pValueParam)
                        End If
                    ElseIf i = 2 Then
                        Dim sOut As String = pGPValue.GetAsText
                        If sOut.Contains("%") Then
                            sOut = ET_DecodeVars(sOut)
                        End If
                        Dim strType As String = ET_DatasourceTypeDetail(sOut)
                        If Not strType = String.Empty Then
                            ' The renoded schema is derived from the input parameter, so the
                            ' input's value is decoded into a table description to reach its
                            ' fields.
                            Dim pParamExist As IGPParameter = paramvalues.Element(0)
                            Dim pGPDetExisting As IGPValue = pGPUtilities.UnpackGPValue(pParamExist)
                            Dim pOutTable As IDETable = pGPUtilities.DecodeDETable(pGPDetExisting)
                            ' If the input cannot be decoded as a table, the loop ends and this
                            ' output keeps its current value.
                            If pOutTable Is Nothing Then
                                Exit For
                            End If
                            Dim pFieldsEE As IFieldsEdit = pOutTable.Fields
                            Dim pCloneF As IClone = CType(pFieldsEE, IClone)
                            ' The input's field collection is cloned, so the conversions below do
                            ' not alter the input description.
                            Dim pFieldsE As IFieldsEdit = CType(pCloneF.Clone, IFieldsEdit)
                            Dim pFields1 As IFields
                            pFields1 = Nothing
                            ' The field conversion depends on the output kind: shapefiles go
                            ' through the dBase conversion, and personal or file geodatabases go
                            ' through the geodatabase conversion.
                            If strType = "Shapefile" Then
                                pFields1 = ET_ConvertToDbfFields2(pFieldsE, Nothing)
                            ElseIf strType = "PGDB" Or strType = "FGDB" Then
                                Dim bAllow As Boolean = True
                                ' The output is refused only when the existence check returns True
                                ' and bAllow has come back False. Otherwise the tool continues to
                                ' the field conversion.
                                If ET_DoesPGDBFeatureClassExist(sOut, bAllow) Then
                                    If Not bAllow Then
                                        ' ReplaceError swaps the default message for this
                                        ' parameter with an error, so the dialog flags the output
                                        ' name.
                                        pMessages.ReplaceError(i, 2, pParam.DisplayName & " Cannot use the name specified. Please set a different name for the output.")
                                        Exit For
                                    End If
                                End If
                                pFields1 = ET_ConvertToPGDBFields2(pFieldsE)
                            Else
                                ' Any other recognised workspace type is rejected as an output.
                                pMessages.ReplaceError(i, 2, pParam.DisplayName & " Unsupported output workspace")
                                Exit For
                            End If
                            ' When a conversion returns Nothing, the unconverted field clone is
                            ' kept.
                            If Not pFields1 Is Nothing Then pFieldsE = CType(pFields1, IFieldsEdit)
                            Dim lCount As Long
                            ' Each of the four integer fields is added only if it is absent, so an
                            ' input that already has ET_ID, for example, does not end up with the
                            ' field twice.
                            lCount = pFieldsE.FindField("ET_ID")
                            If lCount = -1 Then
                                Dim pFldEdit As IFieldEdit = New Field
                                pFldEdit.Name = "ET_ID"
                                pFldEdit.Type = esriFieldType.esriFieldTypeInteger
                                pFieldsE.AddField(pFldEdit)
                            End If
                            lCount = pFieldsE.FindField("ET_FNode")
                            If lCount = -1 Then
                                Dim pFldEdit As IFieldEdit = New Field
                                pFldEdit.Name = "ET_FNode"
                                pFldEdit.Type = esriFieldType.esriFieldTypeInteger
                                pFieldsE.AddField(pFldEdit)
                            End If
                            lCount = pFieldsE.FindField("ET_TNode")
                            If lCount = -1 Then
                                Dim pFldEdit As IFieldEdit = New Field
                                pFldEdit.Name = "ET_TNode"
                                pFldEdit.Type = esriFieldType.esriFieldTypeInteger
                                pFieldsE.AddField(pFldEdit)
                            End If
                            lCount = pFieldsE.FindField("ET_Part")
                            If lCount = -1 Then
                                Dim pFldEdit As IFieldEdit = New Field
                                pFldEdit.Name = "ET_Part"
                                pFldEdit.Type = esriFieldType.esriFieldTypeInteger
                                pFieldsE.AddField(pFldEdit)
                            End If
                            Dim pCloneDef2 As IClone = CType(pGPValue, IClone)
                            Dim pDEF2 As IGPValue = CType(pCloneDef2.Clone, IGPValue)
                            Dim pDEFClass2 As IDEFeatureClass = CType(pDEF2, IDEFeatureClass)
                            ' The renoded output keeps polyline geometry, with the converted input
                            ' fields plus the fields added above.
                            pDEFClass2.ShapeType = esriGeometryType.esriGeometryPolyline
                            pOutTable = CType(pDEFClass2, IDETable)
                            pOutTable.Fields = CType(pFieldsE, IFields)
                            pDEF2 = CType(pDEFClass2, IGPValue)
                            pGPUtilities.PackGPValue(pDEF2, pValueParam)
                        End If
                    End If
                End If
            Next i
            Return pMessages
        Catch
            ' Any exception in validation becomes a single error message, and the messages
            ' gathered so far are still returned.
            pMessages.AddError(2, "EH " & Err.Description & " Validate")
            Return pMessages
        End Try
    End Function

    ''' <summary>
    ''' Resolves the three parameter values, handles any existing outputs, then runs the external
    ''' command. All failures are reported through message rather than thrown.
    ''' </summary>
    Private Sub IGPFunction_Execute(ByVal paramvalues As IArray, ByVal trackcancel As ESRI.ArcGIS.esriSystem.ITrackCancel, ByVal envMgr As ESRI.ArcGIS.Geoprocessing.IGPEnvironmentManager, ByVal message As ESRI.ArcGIS.Geodatabase.IGPMessages) Implements IGPFunction.Execute
        Dim pFC As IFeatureClass = Nothing
        Dim pParam As IGPParameter
        Dim pFCLayer As IFeatureClass = Nothing

        Try
            ' From here on pArray holds the runtime values, not the definitions that Validate
            ' cached.
            pArray = paramvalues

            pParam = pArray.Element(0)
            pGPValue = pParam.Value
            ' Model variables are unpacked, so GetAsText and DecodeFeatureLayer work on the
            ' underlying value.
            If TypeOf pGPValue Is IGPVariable Then pGPValue = pGPUtilities.UnpackGPValue(pGPValue)
            ' DecodeFeatureLayer fills pFC with the input feature class. Its path is what gets
            ' passed on the command line.
            pGPUtilities.DecodeFeatureLayer(pGPValue, pFC, Nothing)
            pParam = pArray.Element(1)
            pGPValue = pParam.Value
            If TypeOf pGPValue Is IGPVariable Then pGPValue = pGPUtilities.UnpackGPValue(pGPValue)
            Dim sFout As String = pGPValue.GetAsText
            Dim pGeoSettings As IGeoProcessorSettings = CType(envMgr, IGeoProcessorSettings)
            ' An existing output is deleted only when the Geoprocessing Options allow overwriting.
            ' Otherwise an error is added and the tool stops without running the command below.
            If pGPUtilities.Exists(pGPValue) Then
                If pGeoSettings.OverwriteOutput = True Then
                    message.AddWarning(sFout & " exists. It will be overwritten")
                    pGPUtilities.Delete(pGPValue)
                Else
                    message.AddError(2, sFout & " exists. If you want to overwrite output, please change the setting in Geoprocessing Options")
                    Exit Sub
                End If
            End If
            pParam = pArray.Element(2)
            pGPValue = pParam.Value
            If TypeOf pGPValue Is IGPVariable Then pGPValue = pGPUtilities.UnpackGPValue(pGPValue)
            Dim sFout2 As String = pGPValue.GetAsText
            Dim pGeoSettings2 As IGeoProcessorSettings = CType(envMgr, IGeoProcessorSettings)
            ' The renoded output follows the same overwrite rule. If this check stops the tool, a
            ' nodes output deleted just above stays deleted.
            If pGPUtilities.Exists(pGPValue) Then
                If pGeoSettings2.OverwriteOutput = True Then
                    message.AddWarning(sFout2 & " exists. It will be overwritten")
                    pGPUtilities.Delete(pGPValue)
                Else
                    message.AddError(2, sFout2 & " exists. If you want to overwrite output, please change the setting in Geoprocessing Options")
                    Exit Sub
                End If
            End If
            Dim sErrHint As String = "Check log file for details."

            Dim sValidTool As String = "RenodePolylines"
            ' Each path is wrapped in double quotes so that paths containing spaces stay one
            ' argument. For example, lines in "a b\in.shp" give RenodePolylines "a b\in.shp" "a
            ' b\nodes.shp" "a b\out.shp".
            Dim sInputP As String = """" & ET_GetDatasetPath(pFC) & """"
            Dim sNodes As String = """" & sFout & """"
            Dim sOutline As String = """" & sFout2 & """"

            Dim sCmd As String = sValidTool & " " & sInputP & " " & sNodes & " " & sOutline

            ' The external call reports success as a Boolean, and a False result turns into an
            ' error message that points to the log.
            Dim bResult As Boolean = LORBEVAN_RunVELVONO.LORBEVAN_RunFunction(sCmd)
            If Not bResult Then
                message.AddError(2, "Error occured in " & sValidTool & sErrHint)
            End If

        Catch
            ' Any exception during execution is turned into an error message that includes
            ' Err.Description.
            message.AddError(2, "Point Distance error: " & Err.Description)
        End Try

    End Sub

#End Region
End Class
