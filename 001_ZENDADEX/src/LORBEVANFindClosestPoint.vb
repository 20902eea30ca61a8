' Defines a geoprocessing tool that finds closest points within a cut-off distance. It checks a
' point layer, an output feature class and a non-negative distance, then hands the work to an
' external runner as one command string. ParameterInfo fixes the parameter order (0 input, 1
' output, 2 cut-off), and Validate and Execute read the parameters by those same indexes. Validate
' layers its own checks on the standard validation and, for the output, attaches a polyline schema
' with four fields so the output's shape is described before the tool runs. Execute resolves the
' input feature class, applies the overwrite setting, builds the command and reports a failure if
' the runner returns False.
Imports ESRI.ArcGIS.CatalogUI
Imports ESRI.ArcGIS.esriSystem
Imports ESRI.ArcGIS.Geodatabase
Imports ESRI.ArcGIS.Geoprocessing
Imports ESRI.ArcGIS.Geometry

Public Class LORBEVANFindClosestPoint
Implements IGPFunction
Implements IGPToolBackground
#Region " Variables "
''' <summary>
''' Scratch slot for the most recently unpacked parameter value, reused by every loop pass in
''' Validate and by each step of Execute.
''' </summary>
Private pGPValue As IGPValue
''' <summary>
''' Validate fills this with the parameter definitions only while it is Nothing. Execute replaces it
''' with the runtime values, so after a run it holds those values instead.
''' </summary>
Private pArray As IArray
Private pGPUtilities As GPUtilities = New GPUtilities

#End Region

#Region "Background"
Public Property CanRunInBackground() As Boolean Implements ESRI.ArcGIS.Geoprocessing.IGPToolBackground.CanRunInBackground
    Get
        ' The setter is ignored; background permission is decided by ET_AllowBackground on every
        ' read.
        Return ETCommon.ET_AllowBackground()
    End Get
    Set(ByVal Value As Boolean)
    End Set
End Property
#End Region

#Region "IGPFunction Implementations"
ReadOnly Property DisplayName() As String Implements ESRI.ArcGIS.Geoprocessing.IGPFunction.DisplayName
    Get
        Return "Find Closest Point"
    End Get
End Property

ReadOnly Property FullName() As IName Implements ESRI.ArcGIS.Geoprocessing.IGPFunction.FullName
    Get
        Dim lToolNumber As Integer = 141
        ' The fixed tool number 141 is the only input used to build the function's name object.
        Return LORBEVANUtils.CreateFunctionNames(lToolNumber)
    End Get
End Property

ReadOnly Property HelpContext() As Integer Implements ESRI.ArcGIS.Geoprocessing.IGPFunction.HelpContext
    Get
        Return 1530
    End Get
End Property

ReadOnly Property HelpFile() As String Implements ESRI.ArcGIS.Geoprocessing.IGPFunction.HelpFile
    Get
        ' The help file is looked up next to the running application's executable, not in a fixed
        ' folder.
        Return My.Application.Info.DirectoryPath & "\ETGeoWizards.chm"
    End Get
End Property

ReadOnly Property MetadataFile() As String Implements ESRI.ArcGIS.Geoprocessing.IGPFunction.MetadataFile
    Get
        Return "LORBEVANFindClosestPoint.xml"
    End Get
End Property

ReadOnly Property Name() As String Implements ESRI.ArcGIS.Geoprocessing.IGPFunction.Name
    Get
        Return "LORBEVANFindClosestPoint"
    End Get
End Property

ReadOnly Property DialogCLSID() As UID Implements ESRI.ArcGIS.Geoprocessing.IGPFunction.DialogCLSID
    Get
        ' Returning Nothing means no custom dialog is supplied, so the geoprocessing framework
        ' builds its standard dialog from ParameterInfo.
        Return Nothing
    End Get
End Property

Function GetRenderer(ByVal pParam As IGPParameter) As Object Implements ESRI.ArcGIS.Geoprocessing.IGPFunction.GetRenderer
    Return Nothing
End Function

Function IsLicensed() As Boolean Implements ESRI.ArcGIS.Geoprocessing.IGPFunction.IsLicensed
    Return True
End Function

ReadOnly Property ParameterInfo() As IArray Implements ESRI.ArcGIS.Geoprocessing.IGPFunction.ParameterInfo
    Get
        Try
            ' The order of the Add calls below fixes indexes 0, 1 and 2, which Validate and
            ' Execute rely on.
            Dim pParameterArray As IArray = New Array
            Dim pParameter As IGPParameterEdit = New GPParameter
            ' 0 - input_dataset 
            Dim pFeatureDomain As IGPFeatureClassDomain = New GPFeatureClassDomain
            ' Only point geometry is accepted for the input layer.
            pFeatureDomain.AddType(esriGeometryType.esriGeometryPoint)
            pParameter.DataType = New GPFeatureLayerType
            pParameter.Domain = pFeatureDomain
            pParameter.Value = New GPFeatureLayer
            pParameter.Direction = esriGPParameterDirection.esriGPParameterDirectionInput
            pParameter.DisplayName = "Input Dataset"
            pParameter.Name = "input_dataset"
            pParameter.Enabled = True
            pParameter.ParameterType = esriGPParameterType.esriGPParameterTypeRequired
            pParameterArray.Add(pParameter)
            ' 1 - out_feature_class 
            pParameter = New GPParameter
            pParameter.DataType = New DEFeatureClassType
            pParameter.Value = New DEFeatureClass
            pParameter.Direction = esriGPParameterDirection.esriGPParameterDirectionOutput
            pParameter.DisplayName = "Output Feature Class"
            pParameter.Name = "out_feature_class"
            pParameter.Enabled = True
            pParameter.ParameterType = esriGPParameterType.esriGPParameterTypeRequired
            pParameterArray.Add(pParameter)
            ' 2 - cutt_off 
            pParameter = New GPParameter
            pParameter.DataType = New GPDoubleType
            pParameter.Value = New GPDouble
            pParameter.Direction = esriGPParameterDirection.esriGPParameterDirectionInput
            ' No unit conversion happens anywhere; the number is passed to the runner exactly as
            ' entered.
            pParameter.DisplayName = "Cut Off distance (in the units of the spatial reference of the input dataset)"
            pParameter.Enabled = True
            pParameter.Name = "cutt_off"
            pParameter.ParameterType = esriGPParameterType.esriGPParameterTypeRequired
            pParameterArray.Add(pParameter)
            Return pParameterArray
        Catch
            ' Any failure while building the definitions returns Nothing instead of a partial
            ' array.
            Return Nothing
        End Try
    End Get
End Property

Function Validate(ByVal paramvalues As IArray, ByVal updateValues As Boolean, _
                  ByVal envMgr As IGPEnvironmentManager) As IGPMessages Implements ESRI.ArcGIS.Geoprocessing.IGPFunction.Validate
    Dim pGPMessages As IGPMessages = New GPMessages
    Try
        Dim i As Integer
        If pArray Is Nothing Then pArray = ParameterInfo
        ' InternalValidate returns one message per parameter. The loop then refines the message at
        ' the same index i through GetMessage(i) and ReplaceError(i, ...).
        pGPMessages = pGPUtilities.InternalValidate(pArray, paramvalues, updateValues, True, envMgr)
        For i = 0 To pArray.Count - 1

            ' Check inputs 
            Dim pActualParam As IGPParameter = CType(pArray.Element(i), IGPParameter)
            ' The values array is read at the same index as the definitions, so both must have the
            ' same order and count.
            Dim pGPParam As IGPParameter = CType(paramvalues.Element(i), IGPParameter)

            pGPValue = pGPUtilities.UnpackGPValue(pGPParam)

            ' Check for the existence of the input data (only single values are checked) 
            Dim pMessage As IGPMessage = pGPMessages.GetMessage(i)
            ' Empty values are skipped, so unfilled parameters keep only the messages from
            ' InternalValidate.
            If Not pGPValue.IsEmpty Then
                If i = 0 Then
                    If pGPUtilities.Exists(pGPValue) Then
                        Dim strValue As String
                        strValue = pGPValue.GetAsText
                        If strValue.Contains("%") Then
                            strValue = ET_Utils.ET_DecodeVars(strValue)
                        End If
                    End If
                ElseIf i = 1 Then 'Output
                    Dim strValue As String
                    strValue = pGPValue.GetAsText
                    ' Text containing % holds variables, which ET_DecodeVars expands before the
                    ' path's data source type is checked.
                    If strValue.Contains("%") Then
                        strValue = ET_Utils.ET_DecodeVars(strValue)
                    End If
                    Dim strType As String
                    strType = UsedInGP.ET_DatasourceTypeDetail(strValue)
                    ' When the type lookup returns String.Empty, no schema is attached and the
                    ' output parameter is left as entered.
                    If Not strType = String.Empty Then
                        Dim lFieldIndex As Long
                        ' The collection starts empty, so each FindField below returns -1 and all
                        ' four fields (Shape, ET_ID, ET_Closest, ET_Dist) are added once.
                        Dim pFdsEdit As IFieldsEdit = New Fields
                        Dim pFldEdit As IFieldEdit
                        lFieldIndex = pFdsEdit.FindField("Shape")
                        If lFieldIndex = -1 Then
                            pFldEdit = New Field
                            pFldEdit.Name = "Shape"
                            pFldEdit.Type = esriFieldType.esriFieldTypeGeometry
                            pFdsEdit.AddField(pFldEdit)
                        End If
                        lFieldIndex = pFdsEdit.FindField("ET_ID")
                        If lFieldIndex = -1 Then
                            pFldEdit = New Field
                            pFldEdit.Name = "ET_ID"
                            pFldEdit.Type = esriFieldType.esriFieldTypeInteger
                            pFdsEdit.AddField(pFldEdit)
                        End If
                        lFieldIndex = pFdsEdit.FindField("ET_Closest")
                        If lFieldIndex = -1 Then
                            pFldEdit = New Field
                            pFldEdit.Name = "ET_Closest"
                            pFldEdit.Type = esriFieldType.esriFieldTypeInteger
                            pFdsEdit.AddField(pFldEdit)
                        End If
                        lFieldIndex = pFdsEdit.FindField("ET_Dist")
                        If lFieldIndex = -1 Then
                            pFldEdit = New Field
                            pFldEdit.Name = "ET_Dist"
                            pFldEdit.Type = esriFieldType.esriFieldTypeDouble
                            pFdsEdit.AddField(pFldEdit)
                        End If

                        Dim pClone As IClone
                        pClone = CType(pGPValue, IClone)
                        Dim pgpV As IGPValue
                        ' The schema is set on a clone, and the result only reaches the parameter
                        ' through PackGPValue below.
                        pgpV = CType(pClone.Clone, IGPValue)


                        Dim pDefc As IDEFeatureClass
                        pDefc = CType(pgpV, IDEFeatureClass)


                        ' The output is described as polylines even though the input is points.
                        pDefc.ShapeType = esriGeometryType.esriGeometryPolyline
                        Dim pDEtab As IDETable
                        pDEtab = CType(pDefc, IDETable)
                        pDEtab.Fields = pFdsEdit

                        pgpV = CType(pDEtab, IGPValue)

                        ' Packing the described value back into the parameter lets later tools see
                        ' the output's fields and geometry type before the tool runs.
                        pGPUtilities.PackGPValue(pgpV, pGPParam)
                    End If
                ElseIf i = 2 Then
                    ' CDbl throws on non-numeric text, and the outer Catch turns that into an "EH
                    ' ... Validate" error. A value of 0 passes this check.
                    If CDbl(pGPValue.GetAsText) < 0 Then
                        ' The standard message for parameter 2 is replaced with an error, using 2
                        ' as the code.
                        pGPMessages.ReplaceError(i, 2, pActualParam.DisplayName & ":  Negative values are not allowed!")
                    End If
                End If
            End If
        Next i
        Return pGPMessages
    Catch
        pGPMessages.AddError(2, "EH " & Err.Description & " Validate")
        Return pGPMessages
    End Try
End Function

Sub Execute(ByVal paramvalues As IArray, ByVal trackcancel As ESRI.ArcGIS.esriSystem.ITrackCancel, ByVal envMgr As IGPEnvironmentManager, ByVal message As IGPMessages) Implements ESRI.ArcGIS.Geoprocessing.IGPFunction.Execute
    Dim pInFeatCls As IFeatureClass = Nothing
    Try

        'get parameters from parameter array
        pArray = paramvalues             'GP Parameters
        Dim pGPParameter As IGPParameter
        pGPParameter = CType(pArray.Element(0), IGPParameter)
        pGPValue = pGPParameter.Value
        ' Model or script variables are unpacked to their underlying value before use.
        If TypeOf pGPValue Is IGPVariable Then pGPValue = pGPUtilities.UnpackGPValue(pGPValue)
        Dim pQueryFilter As IQueryFilter = Nothing
        ' DecodeFeatureLayer fills pInFeatCls by reference from the layer value.
        pGPUtilities.DecodeFeatureLayer(pGPValue, pInFeatCls, pQueryFilter)
        pGPParameter = CType(pArray.Element(1), IGPParameter)
        pGPValue = pGPParameter.Value
        If TypeOf pGPValue Is IGPVariable Then pGPValue = pGPUtilities.UnpackGPValue(pGPValue)
        Dim strOutFeatureClasses As String
        strOutFeatureClasses = pGPValue.GetAsText
        Dim pGPSetting As IGeoProcessorSettings = CType(envMgr, IGeoProcessorSettings)
        ' An existing output is deleted only when the environment allows overwriting; otherwise
        ' the tool stops with an error before anything runs.
        If pGPUtilities.Exists(pGPValue) Then
            If pGPSetting.OverwriteOutput Then
                message.AddWarning(strOutFeatureClasses & " exists. It will be overwritten")
                ' The old output is removed before the runner is called, so the runner is left to
                ' create it fresh.
                pGPUtilities.Delete(pGPValue)
            Else
                message.AddError(2, strOutFeatureClasses & " exists. If you want to overwrite output, please change the setting in Geoprocessing Options")
                Exit Sub
            End If
        End If

        pGPParameter = CType(pArray.Element(2), IGPParameter)
        pGPValue = pGPParameter.Value
        If TypeOf pGPValue Is IGPVariable Then pGPValue = pGPUtilities.UnpackGPValue(pGPValue)
        Dim dCutOff As Double
        ' Non-numeric text throws here and ends up in the Catch at the bottom.
        dCutOff = CDbl(pGPValue.GetAsText)

        Dim strMess As String
        strMess = "Check log file for details."
        Dim strTool As String
        strTool = "FindClosestPoint"


        Dim strInput As String
        Dim StrOutput As String
        ' Quotes keep a path with spaces together as a single argument in the command string.
        strInput = Chr(34) & UsedInGP.ET_GetDatasetPath(pInFeatCls) & Chr(34)
        StrOutput = Chr(34) & strOutFeatureClasses & Chr(34)

        Dim strFunction As String
        ' For input "in.shp", output "out.shp" and cut-off 25.5, this gives FindClosestPoint
        ' "in.shp" "out.shp" 25.5. The Double is turned into text with the current culture's
        ' format, so the decimal separator follows the machine's culture settings.
        strFunction = strTool & " " & strInput & " " & StrOutput & " " & dCutOff
        Dim bResult As Boolean
        ' The runner reports success only through this Boolean; no other result comes back into
        ' this method.
        bResult = LORBEVAN_RunVELVONO.LORBEVAN_RunFunction(strFunction)

        ' A False result is recorded as a severity-2 error in the tool's messages; the exception
        ' path is separate.
        If Not bResult Then
            message.AddError(2, "Error occured in " & strTool & strMess)
        End If
    Catch
        ' Any exception during setup or the call becomes a severity-2 message instead of leaving
        ' the method.
        message.AddError(2, "Create Centerlines error: " & Err.Description)
    End Try

End Sub
#End Region

End Class
