' Defines a geoprocessing tool that takes a polygon layer, an output feature class, a fuzzy
' tolerance and an optional overlap feature class, and hands the cleaning work to an external
' routine through one command string. ParameterInfo fixes the four parameters in order, and
' Validate and Execute both read them by index 0 to 3, so that order must stay in step across all
' three. Validate fills in a default tolerance derived from the input, builds the output schema
' from the input's fields and checks the tolerance against that default. Execute unpacks the same
' values, deletes or refuses existing outputs according to the overwrite setting, then calls
' LORBEVAN_RunFunction and reports an error if it returns False. The pArray and pGPValue fields
' serve as working state for both methods.
Imports ESRI.ArcGIS.Geodatabase
Imports ESRI.ArcGIS.esriSystem
Imports ESRI.ArcGIS.Geometry
Imports ESRI.ArcGIS.Geoprocessing

Public Class LORBEVANCleanPolygon
    Implements IGPFunction, IGPToolBackground
    ''' <summary>
    ''' Working value that each step overwrites with the parameter it is currently reading, so it
    ''' holds nothing meaningful between calls.
    ''' </summary>
    Private pGPValue As IGPValue
    ''' <summary>
    ''' Parameter array shared by Validate and Execute. Validate fills it from ParameterInfo only
    ''' when it is empty, while Execute replaces it with the runtime values, so a later Validate on
    ''' the same instance uses those values instead of fresh definitions.
    ''' </summary>
    Private pArray As IArray
    Private pGPUtilities As GPUtilities = New GPUtilitiesClass

#Region "IGPToolBackground Members"

    ''' <summary>
    ''' The setter discards its value; the getter returns whatever ET_AllowBackground reports each
    ''' time it is read.
    ''' </summary>
    Public Property CanRunInBackground As Boolean Implements IGPToolBackground.CanRunInBackground
        Get
            Return ET_AllowBackground()
        End Get
        Set(value As Boolean)

        End Set
    End Property

#End Region


#Region "IGPFunction Members"
    Private ReadOnly Property IGPFunction_DisplayName() As String Implements IGPFunction.DisplayName
        Get
            Return "Clean Polygons"
        End Get
    End Property

    Private ReadOnly Property IGPFunction_FullName() As IName Implements IGPFunction.FullName
        Get
            Dim x As Integer = 0
            ' Passes 0 to CreateFunctionNames and returns its result as the tool's IName.
            Return CType(LORBEVANUtils.CreateFunctionNames(x), IName)
        End Get
    End Property

    Private ReadOnly Property IGPFunction_HelpContext() As Integer Implements IGPFunction.HelpContext
        Get
            Return 1014
        End Get
    End Property

    Private ReadOnly Property IGPFunction_HelpFile() As String Implements IGPFunction.HelpFile
        Get
            ' The help file is expected in the directory of the running application.
            Return My.Application.Info.DirectoryPath & "\ETGeoWizards.chm"
        End Get
    End Property

    Private ReadOnly Property IGPFunction_MetadataFile() As String Implements IGPFunction.MetadataFile
        Get
            Return "LORBEVANCleanPolygons.xml"
        End Get
    End Property

    Private ReadOnly Property IGPFunction_Name() As String Implements IGPFunction.Name
        Get
            Return "LORBEVANCleanPolygon"
        End Get
    End Property

    Private ReadOnly Property IGPFunction_DialogCLSID() As UID Implements IGPFunction.DialogCLSID
        Get
            Return Nothing
        End Get
    End Property

    Private Function IGPFunction_GetRenderer(ByVal pParam As IGPParameter) As Object Implements IGPFunction.GetRenderer
        Return Nothing
    End Function

    Private Function IGPFunction_IsLicensed() As Boolean Implements IGPFunction.IsLicensed
        Return True
    End Function

    ''' <summary>
    ''' Builds the four parameter definitions in this order: input polygon layer, output feature
    ''' class, fuzzy tolerance, optional overlap feature class. Validate and Execute address them by
    ''' these indexes, so inserting or reordering one here shifts all of that code. Any exception
    ''' yields Nothing instead of a partial array.
    ''' </summary>
    Private ReadOnly Property IGPFunction_ParameterInfo() As IArray Implements IGPFunction.ParameterInfo
        Get
            Try
                Dim [paramArray] As IArray = New ArrayClass
                Dim paramEdit As IGPParameterEdit = New GPParameterClass
                Dim paramFeatureTypes As IGPFeatureClassDomain

                'input feature class
                paramFeatureTypes = New GPFeatureClassDomainClass()
                ' Restricting the domain to polygon geometry means only polygon layers pass the
                ' standard validation for the input.
                paramFeatureTypes.AddType(esriGeometryType.esriGeometryPolygon)
                paramEdit.DataType = New GPFeatureLayerTypeClass
                paramEdit.Domain = CType(paramFeatureTypes, IGPDomain)
                paramEdit.Value = New GPFeatureLayerClass
                paramEdit.Direction = esriGPParameterDirection.esriGPParameterDirectionInput
                paramEdit.DisplayName = "Input Dataset"
                paramEdit.Name = "input_dataset"
                paramEdit.Enabled = True
                paramEdit.ParameterType = esriGPParameterType.esriGPParameterTypeRequired
                [paramArray].Add(paramEdit)


                'output feature class
                paramEdit = New GPParameterClass
                paramEdit.DataType = New DEFeatureClassTypeClass
                paramEdit.Value = New DEFeatureClassClass
                paramEdit.Direction = esriGPParameterDirection.esriGPParameterDirectionOutput
                paramEdit.DisplayName = "Output Feature Class"
                paramEdit.Name = "out_feature_class"
                paramEdit.Enabled = True
                paramEdit.ParameterType = esriGPParameterType.esriGPParameterTypeRequired
                [paramArray].Add(paramEdit)

                'fuzzy tolerance
                paramEdit = New GPParameterClass
                paramEdit.DataType = New GPDoubleTypeClass
                paramEdit.Value = New GPDoubleClass
                paramEdit.Direction = esriGPParameterDirection.esriGPParameterDirectionInput
                paramEdit.DisplayName = "Fuzzy Tolerance"
                paramEdit.Enabled = True
                paramEdit.Name = "fuzzy_tolerance"
                paramEdit.ParameterType = esriGPParameterType.esriGPParameterTypeRequired
                [paramArray].Add(paramEdit)

                paramEdit = New GPParameterClass
                paramEdit.DataType = New DEFeatureClassTypeClass
                paramEdit.Value = New DEFeatureClassClass
                paramEdit.Direction = esriGPParameterDirection.esriGPParameterDirectionOutput
                paramEdit.DisplayName = "Overlap Feature Class"
                paramEdit.Enabled = True
                paramEdit.Name = "overlap_feature_class"
                ' Only this output is optional; Execute treats a blank path for it as no overlap
                ' output.
                paramEdit.ParameterType = esriGPParameterType.esriGPParameterTypeOptional
                [paramArray].Add(paramEdit)

                Return [paramArray]

            Catch
                Return Nothing
            End Try
        End Get
    End Property

    ''' <summary>
    ''' Runs the standard checks first and then walks the parameters in index order. Because the
    ''' input at index 0 is handled before the tolerance at index 2, the default tolerance computed
    ''' from the input is available when the tolerance is checked. Any exception, such as tolerance
    ''' text that is not a number, ends in a single error that carries the exception text.
    ''' </summary>
    Private Function IGPFunction_Validate(ByVal paramvalues As IArray, ByVal updateValues As Boolean, ByVal envMgr As Geoprocessing.IGPEnvironmentManager) As IGPMessages Implements IGPFunction.Validate
        Dim FuzzyTolerance As Double
        Dim pFeatureClass As IFeatureClass = Nothing
        Dim msg As IGPMessage
        Dim gpMessages As IGPMessages
        gpMessages = New GPMessagesClass
        Try
            If pArray Is Nothing Then
                pArray = Me.IGPFunction_ParameterInfo
            End If
            gpMessages = pGPUtilities.InternalValidate(pArray, paramvalues, updateValues, True, envMgr)
            Dim i As Integer
            Dim sDSName As String
            Dim paramvar As IGPParameter
            Dim pDEFeatureClass As IDEFeatureClass
            Dim pQueryFilter As IQueryFilter

            For i = 0 To pArray.Count - 1
                Dim param As IGPParameter = CType(pArray.Element(i), IGPParameter)
                Dim paramvar2 As IGPParameter = CType(paramvalues.Element(i), IGPParameter)
                ' Each value is unpacked from its parameter before any check, so variables are
                ' resolved to their actual values.
                pGPValue = pGPUtilities.UnpackGPValue(paramvar2)

                'try to find error message for this parameter index
                msg = gpMessages.GetMessage(i)

                If Not pGPValue.IsEmpty Then
                    If i = 0 Then ' input feature class
                        If pGPUtilities.Exists(pGPValue) Then
                            sDSName = pGPValue.GetAsText
                            If sDSName.Contains("%") Then sDSName = ET_Utils.ET_DecodeVars(sDSName)

                            pQueryFilter = Nothing
                            pGPUtilities.DecodeFeatureLayer(pGPValue, pFeatureClass, pQueryFilter)
                            ' The default tolerance is computed from the input feature class. When
                            ' the input is empty or does not exist, this stays 0 and the ratio
                            ' checks on the tolerance below are skipped.
                            FuzzyTolerance = ET_CalcFuzzyToleranceFC2(pFeatureClass)


                            ' Index 2 of the values array is the tolerance parameter.
                            paramvar = CType(paramvalues.Element(2), IGPParameter)

                            ' The tolerance is filled in only while the user has not edited it,
                            ' written with ten decimals. Validation then runs again so the
                            ' messages reflect the new value.
                            If (Not paramvar.Altered) Then
                                Dim outParam As IGPValue = pGPUtilities.UnpackGPValue(paramvar)
                                outParam.SetAsText(FuzzyTolerance.ToString("F10"))
                                pGPUtilities.PackGPValue(outParam, paramvar)
                                gpMessages = pGPUtilities.InternalValidate(pArray, paramvalues, updateValues, True, envMgr)
                            End If
                        End If
                    ElseIf i = 1 Then ' output feature class

                        Dim tempOutDSName As String
                        tempOutDSName = pGPValue.GetAsText
                        If tempOutDSName.Contains("%") Then tempOutDSName = ET_Utils.ET_DecodeVars(tempOutDSName)
                        ' The detailed datasource type decides which field conversion applies; an
                        ' empty result leaves the output value as it is.
                        Dim outdsType As String = UsedInGP.ET_DatasourceTypeDetail(tempOutDSName)
                        If Not outdsType = String.Empty Then
                            Dim BackupTable As IDETable = pGPUtilities.DecodeDETable(pGPUtilities.UnpackGPValue(CType(paramvalues.Element(0), IGPParameter)))
                            ' Leaving the loop here also skips the tolerance and overlap checks
                            ' for this pass.
                            If BackupTable Is Nothing Then Exit For

                            Dim tempFeatureClass As IDEFeatureClass = BackupTable
                            Dim backupfields As IFieldsEdit = BackupTable.Fields
                            Dim clone As IClone = backupfields
                            ' The code works on a clone of the input's fields, so converting them
                            ' for the output does not change the input's schema.
                            Dim tmpfields As IFieldsEdit = clone.Clone

                            Dim outFields As IFields = Nothing
                            If outdsType = "Shapefile" Then
                                outFields = UsedInGP.ET_ConvertToDbfFields2(tmpfields, Nothing)
                            ElseIf (outdsType = "PGDB" Or outdsType = "FGDB") Then
                                Dim ready As Boolean = True
                                ' ready comes back False when an existing class with this name
                                ' cannot be used, and that becomes an error on the output
                                ' parameter.
                                If UsedInGP.ET_DoesPGDBFeatureClassExist(tempOutDSName, ready) Then
                                    If Not ready Then
                                        gpMessages.ReplaceError(i, 2, param.DisplayName & " Cannot use the name specified. Please set a different name for the output.")
                                        Exit For
                                    End If
                                End If
                                outFields = UsedInGP.ET_ConvertToPGDBFields2(tmpfields)
                            Else
                                gpMessages.ReplaceError(i, 2, param.DisplayName & " Unsupported output workspace")
                                Exit For
                            End If

                            If Not outFields Is Nothing Then
                                tmpfields = outFields
                            End If

                            clone = pGPValue
                            ' The output value is cloned, given the input's shape type and the
                            ' converted fields, then packed back so the output carries the
                            ' expected schema.
                            Dim dt As IGPValue = CType(clone.Clone, IGPValue)
                            pDEFeatureClass = dt

                            pDEFeatureClass.ShapeType = tempFeatureClass.ShapeType
                            BackupTable = pDEFeatureClass
                            BackupTable.Fields = tmpfields
                            dt = BackupTable

                            pGPUtilities.PackGPValue(dt, paramvalues.Element(i))

                        End If
                    ElseIf i = 2 Then 'fuzzy tolerance
                        ' Order matters here. The 100000-times check runs before the 1000-times
                        ' one, so a value gets the milder warning only when it falls between the
                        ' two. With a default of 0.001: 200 exceeds 100 and is called far too big;
                        ' 5 exceeds 1 and is called too big; 0.000005 is below 0.00001 and is
                        ' called too small. A default of 0 skips all three ratio checks.
                        If CDbl(pGPValue.GetAsText) < 0 Then
                            gpMessages.ReplaceError(i, 2, param.DisplayName & ":  Negative values are not allowed!")
                        ElseIf CDbl(pGPValue.GetAsText) = 0 Then             'fuzzy tolerance =0
                            gpMessages.ReplaceWarning(i, "Fuzzy tolerance is 0. The default Fuzzy tolerance will be used!")
                        ElseIf CDbl(pGPValue.GetAsText) > (FuzzyTolerance * 100000) And FuzzyTolerance <> 0 Then
                            gpMessages.ReplaceWarning(i, "The assigned tolerance is far too big. The default Fuzzy tolerance will be used!")
                        ElseIf CDbl(pGPValue.GetAsText) < (FuzzyTolerance / 100) And FuzzyTolerance <> 0 Then
                            gpMessages.ReplaceWarning(i, "The assigned tolerance is too small. Some of the problems might not be solved!")
                        ElseIf CDbl(pGPValue.GetAsText) > (FuzzyTolerance * 1000) And FuzzyTolerance <> 0 Then
                            gpMessages.ReplaceWarning(i, "The assigned tolerance is too big. This might result in some unwanted aproximations of the input shapes!")
                        End If

                    ElseIf i = 3 Then 'output overlap feature class
                        Dim tt As String
                        tt = pGPValue.GetAsText
                        If tt.Contains("%") Then tt = ET_Utils.ET_DecodeVars(tt)
                        Dim outdsType As String = UsedInGP.ET_DatasourceTypeDetail(tt)

                        Dim clone As IClone = pGPValue
                        Dim dt As IGPValue = CType(clone.Clone, IGPValue)
                        Dim outFC As IDEFeatureClass = dt
                        ' The overlap output is declared with point geometry, whatever the input's
                        ' shape is.
                        outFC.ShapeType = esriGeometryType.esriGeometryPoint

                        dt = outFC
                        pGPUtilities.PackGPValue(dt, paramvalues.Element(i))
                    End If
                End If
            Next
            Return gpMessages
        Catch
            gpMessages.AddError(2, "EH " & Err.Description & " Validate")
            Return gpMessages
        End Try

    End Function

    ''' <summary>
    ''' Reads the four parameters by the same indexes as ParameterInfo, unpacking any that arrive as
    ''' variables. It checks both outputs against the overwrite setting before building one command
    ''' line for LORBEVAN_RunFunction. Failures are added to message rather than thrown.
    ''' </summary>
    Private Sub IGPFunction_Execute(ByVal paramvalues As IArray, ByVal trackcancel As ITrackCancel, ByVal envMgr As Geoprocessing.IGPEnvironmentManager, ByVal message As IGPMessages) Implements IGPFunction.Execute
        Dim OverlapFeatures As Boolean
        Dim FuzzyTolerance As Double
        Dim pFeatureClass As IFeatureClass = Nothing
        Try
            'assign global array
            pArray = paramvalues

            Dim param As IGPParameter = CType(pArray.Element(0), IGPParameter)
            pGPValue = param.Value

            If TypeOf pGPValue Is IGPVariable Then
                pGPValue = pGPUtilities.UnpackGPValue(pGPValue)
            End If

            Dim pQueryFilter As IQueryFilter = Nothing
            ' Resolves the layer to its feature class, whose dataset path goes into the command
            ' below.
            pGPUtilities.DecodeFeatureLayer(pGPValue, pFeatureClass, pQueryFilter)

            param = CType(pArray.Element(1), IGPParameter)
            pGPValue = param.Value
            If TypeOf pGPValue Is IGPVariable Then
                pGPValue = pGPUtilities.UnpackGPValue(pGPValue)
            End If
            Dim OutputFeatureclass As String = pGPValue.GetAsText

            'check for overwrite.
            Dim gpEnvironmentMgr As IGeoProcessorSettings = envMgr
            ' An existing output is deleted only when the environment allows overwriting;
            ' otherwise the tool stops with an error before anything runs.
            If pGPUtilities.Exists(pGPValue) Then
                If gpEnvironmentMgr.OverwriteOutput Then
                    message.AddWarning(OutputFeatureclass & " exists. It will be overwritten")
                    pGPUtilities.Delete(pGPValue)
                Else
                    message.AddError(2, OutputFeatureclass & " exists. If you want to overwrite output, please change the setting in Geoprocessing Options")
                    Exit Sub
                End If
            End If

            param = CType(pArray.Element(2), IGPParameter)
            pGPValue = param.Value
            If TypeOf pGPValue Is IGPVariable Then
                pGPValue = pGPUtilities.UnpackGPValue(pGPValue)
            End If
            ' CDbl parses using the current culture; text that is not a number throws and is
            ' reported by the Catch block.
            FuzzyTolerance = CDbl(pGPValue.GetAsText)

            'expected output geometry - point geom
            param = CType(pArray.Element(3), IGPParameter)
            pGPValue = param.Value
            If TypeOf pGPValue Is IGPVariable Then
                pGPValue = pGPUtilities.UnpackGPValue(pGPValue)
            End If
            Dim OverlapFeatureClass As String = pGPValue.GetAsText

            'check for overwrite.
            If pGPUtilities.Exists(pGPValue) Then
                ' The same overwrite rule as for the main output is applied to the overlap class,
                ' before the blank case below is examined.
                If gpEnvironmentMgr.OverwriteOutput Then
                    message.AddWarning(OverlapFeatureClass & " exists. It will be overwritten")
                    pGPUtilities.Delete(pGPValue)
                Else
                    message.AddError(2, OverlapFeatureClass & " exists. If you want to overwrite output, please change the setting in Geoprocessing Options")
                    Exit Sub
                End If
            End If

            ' A path that is empty or contains only spaces means no overlap output was requested.
            If Len(Trim(OverlapFeatureClass)) = 0 Then
                OverlapFeatures = False
            Else
                OverlapFeatures = True
            End If

            'Run external function
            Dim bPassed As Boolean
            Dim sMsgError As String = "Check log file for details."
            Dim sGWParam As String
            Dim sCommand As String = "CleanPolygons"
            Dim sDataset As String = """" & UsedInGP.ET_GetDatasetPath(pFeatureClass) & """"
            Dim sFuzzyTolerance As String = """" & OutputFeatureclass & """"
            Dim sOverlapFeautureclass As String = """" & OverlapFeatureClass & """"

            ' Arguments are separated by spaces, and every path is wrapped in double quotes so
            ' that spaces inside paths survive. The tolerance is the only unquoted value.
            ' sFuzzyTolerance carries the quoted output path, not the tolerance. For a tolerance
            ' of 0.5 and no overlap output, the line ends with the quoted output path, then 0.5,
            ' then a pair of empty quotes.
            sGWParam = sCommand & " " & sDataset & " " & sFuzzyTolerance & " " & FuzzyTolerance & " " & sOverlapFeautureclass

            ' Success is judged only by the Boolean returned. The error text points to a log file
            ' for details.
            bPassed = LORBEVAN_RunFunction(sGWParam)

            If (bPassed = False) Then
                message.AddError(2, "Error occured in " & sCommand & sMsgError)
            End If

        Catch
            ' Any exception while reading parameters or running the command becomes one error with
            ' its description.
            message.AddError(2, "Clean Polygon error: " & Err.Description)
        End Try
    End Sub

#End Region

    
End Class
