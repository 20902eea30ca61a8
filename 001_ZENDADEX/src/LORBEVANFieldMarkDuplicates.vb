' Defines an ArcGIS geoprocessing tool that marks duplicate values of one field in a feature
' layer. ParameterInfo declares four parameters in a fixed order: input layer, field, mark option
' and derived output. Validate and Execute both read values by those positions. Validate checks
' the inputs through GPUtilities and can describe the output as the input table with an integer
' ET_DUP field added. Execute decodes the layer to a feature class, turns the mark option into a
' flag and hands the work to ZZFrom114.ET_MarkDuplicates2, reporting any failure as a
' geoprocessing error. The pArray and pGPValue fields are shared between these methods.
Imports System.Runtime.InteropServices
Imports ESRI.ArcGIS.esriSystem
Imports ESRI.ArcGIS.DataSourcesFile
Imports ESRI.ArcGIS.CatalogUI
Imports ESRI.ArcGIS.Geoprocessing
Imports ESRI.ArcGIS.Geodatabase

Public Class LORBEVANFieldMarkDuplicates
    Implements IGPFunction
    ''' <summary>
    ''' Scratch value reused by Validate and Execute for whichever parameter is being read; each use
    ''' assigns it before reading it.
    ''' </summary>
    Private pGPValue As IGPValue
    ''' <summary>
    ''' Parameter array: Validate builds it from ParameterInfo only while it is Nothing, and Execute
    ''' replaces it with the runtime values array.
    ''' </summary>
    Private pArray As IArray
    ''' <summary>
    ''' Helper for validation, unpacking variables and decoding layers and tables, created once per
    ''' tool instance.
    ''' </summary>
    Private pGPUtilities As GPUtilities = New GPUtilities

    Private ReadOnly Property IGPFunction_DisplayName() As String Implements IGPFunction.DisplayName
        Get
            Return "Field Mark Duplicates"
        End Get
    End Property

    Private ReadOnly Property IGPFunction_FullName() As IName Implements IGPFunction.FullName
        Get
            Return LORBEVANUtils.CreateFunctionNames(145)
        End Get
    End Property

    Private ReadOnly Property IGPFunction_HelpContext() As Integer Implements IGPFunction.HelpContext
        Get
            Return 1560
        End Get
    End Property

    Private ReadOnly Property IGPFunction_HelpFile() As String Implements IGPFunction.HelpFile
        Get
            ' The help file is resolved in the directory of the running application, so it must be
            ' installed there.
            Return My.Application.Info.DirectoryPath & "\ETGeoWizards.chm"
        End Get
    End Property

    Private ReadOnly Property IGPFunction_MetadataFile() As String Implements IGPFunction.MetadataFile
        Get
            Return "LORBEVANFieldMarkDuplicates.xml"
        End Get
    End Property

    Private ReadOnly Property IGPFunction_Name() As String Implements IGPFunction.Name
        Get
            Return "LORBEVANFieldMarkDuplicates"
        End Get
    End Property

    Private ReadOnly Property IGPFunction_DialogCLSID() As UID Implements IGPFunction.DialogCLSID
        Get
            ' Returning Nothing leaves the tool on the standard geoprocessing dialog.
            Return Nothing
        End Get
    End Property

    Private Function IGPFunction_GetRenderer(ByVal pParam As IGPParameter) As Object Implements IGPFunction.GetRenderer
        Return Nothing
    End Function

    Private Function IGPFunction_IsLicensed() As Boolean Implements IGPFunction.IsLicensed
        ' The tool reports itself licensed unconditionally, so licensing never disables it.
        Return True
    End Function

    Private ReadOnly Property IGPFunction_ParameterInfo() As IArray Implements IGPFunction.ParameterInfo
        Get

            ' Create a UID object that will be used to set the dialog class
            ' that should be shown for each parameter

            Dim pClassID As UID = New UIDClass

            ' Any failure while building the parameters makes the property return Nothing instead
            ' of throwing.
            Try
                ' Create an array to store the parameters for the tool

                Dim pParamArray As IArray = New ArrayClass
                ' INPUT Dataset
                Dim pInFeatLayerParam As IGPParameterEdit = New GPParameterClass
                ' Parameter 0 is the required input layer, and both Validate and Execute read it
                ' at index 0.
                pInFeatLayerParam.DataType = New GPFeatureLayerType
                pInFeatLayerParam.Value = New GPFeatureLayer
                pInFeatLayerParam.Direction = esriGPParameterDirection.esriGPParameterDirectionInput
                pInFeatLayerParam.DisplayName = "Input Dataset"
                pInFeatLayerParam.Name = "input_dataset"
                pInFeatLayerParam.Enabled = True
                pInFeatLayerParam.ParameterType = esriGPParameterType.esriGPParameterTypeRequired

                pParamArray.Add(pInFeatLayerParam)

                ' INPUT Field
                Dim pinFieldParam As IGPParameterEdit = New GPParameterClass
                pinFieldParam.DataType = New FieldType

                ' Restricts the field picker to these eight field types, so object ID, geometry,
                ' GUID and raster fields are not offered.
                Dim pFieldDom As IGPFieldDomain = New GPFieldDomain
                pFieldDom.AddType(esriFieldType.esriFieldTypeDouble)
                pFieldDom.AddType(esriFieldType.esriFieldTypeInteger)
                pFieldDom.AddType(esriFieldType.esriFieldTypeSingle)
                pFieldDom.AddType(esriFieldType.esriFieldTypeSmallInteger)
                pFieldDom.AddType(esriFieldType.esriFieldTypeString)
                pFieldDom.AddType(esriFieldType.esriFieldTypeDate)
                pFieldDom.AddType(esriFieldType.esriFieldTypeBlob)
                pFieldDom.AddType(esriFieldType.esriFieldTypeXML)

                pinFieldParam.Domain = pFieldDom

                pinFieldParam.Value = New Field
                pinFieldParam.Direction = esriGPParameterDirection.esriGPParameterDirectionInput
                pinFieldParam.DisplayName = "Input Field"
                pinFieldParam.Enabled = True
                ' The dependency fills the field list from whatever dataset is chosen in
                ' input_dataset.
                pinFieldParam.AddDependency("input_dataset")
                pinFieldParam.Name = "in_field"
                pinFieldParam.ParameterType = esriGPParameterType.esriGPParameterTypeRequired
                pinFieldParam.ControlCLSID = pClassID
                pParamArray.Add(pinFieldParam)

                ' Parameter 2 is the mark option, which Execute reads at index 2.
                Dim pMarkOptParam As IGPParameterEdit = New GPParameterClass
                pMarkOptParam.DataType = New GPStringType
                pMarkOptParam.Value = New GPString
                pMarkOptParam.Direction = esriGPParameterDirection.esriGPParameterDirectionInput
                pMarkOptParam.DisplayName = "Mark option"
                pMarkOptParam.Enabled = True
                pMarkOptParam.Name = "mark_option"
                pMarkOptParam.ParameterType = esriGPParameterType.esriGPParameterTypeRequired
                pMarkOptParam.AddDependency("input_dataset")

                Dim pMarkDom As IGPCodedValueDomain = New GPCodedValueDomain

                pMarkDom.AddStringCode("ID", "ID")

                pMarkDom.AddStringCode("Count", "Count")

                ' The empty code lets the option be left blank; Execute gives a blank the same
                ' flag as Count.
                pMarkDom.AddStringCode("", "")

                pMarkOptParam.Domain = pMarkDom

                pParamArray.Add(pMarkOptParam)

                ' OUTPUT Feature Class
                Dim pOutFeature As IGPParameterEdit = New GPParameterClass
                ' Parameter 3 is derived, so the user never enters it; Validate fills it by
                ' packing the cloned input with the ET_DUP field added.
                pOutFeature.DataType = New GPFeatureLayerType
                pOutFeature.Value = New GPFeatureLayer
                pOutFeature.Direction = esriGPParameterDirection.esriGPParameterDirectionOutput
                pOutFeature.DisplayName = "Output Feature Class"
                pOutFeature.Enabled = True
                pOutFeature.Name = "out_feature_class"
                pOutFeature.ParameterType = esriGPParameterType.esriGPParameterTypeDerived
                pParamArray.Add(pOutFeature)

                Return pParamArray

            Catch
                Return Nothing
            End Try

        End Get
    End Property

    ''' <summary>
    ''' Runs the standard checks in InternalValidate first, then walks the parameters by index; the
    ''' Select Case branches assume the order set in ParameterInfo, so reordering parameters there
    ''' must be mirrored here.
    ''' </summary>
    Private Function IGPFunction_Validate(ByVal paramvalues As ESRI.ArcGIS.esriSystem.IArray, ByVal updateValues As Boolean, ByVal envMgr As ESRI.ArcGIS.Geoprocessing.IGPEnvironmentManager) As ESRI.ArcGIS.Geodatabase.IGPMessages Implements ESRI.ArcGIS.Geoprocessing.IGPFunction.Validate
        Dim pMessages As IGPMessages = New GPMessages
        Dim pLastInputValue As IGPValue = Nothing
        'Check the arguments
        If pArray Is Nothing Then pArray = IGPFunction_ParameterInfo
        pMessages = pGPUtilities.InternalValidate(pArray, paramvalues, updateValues, True, envMgr)
        Dim pParameter As IGPParameter, pParameter2 As IGPParameter
        Dim pMessage As IGPMessage
        Dim valPath As String
        Dim pTotNames As String = String.Empty
        Dim pPropFieldName As IClone = Nothing, pFieldValue As IGPValue = Nothing

        Try

            For i As Integer = 0 To pArray.Count - 1
                pParameter = pArray.Element(i)
                pParameter2 = paramvalues.Element(i)
                ' Model variables are unpacked so each branch works on the underlying value.
                pGPValue = pGPUtilities.UnpackGPValue(pParameter2)
                pMessage = pMessages.GetMessage(i)
                Select Case i
                    Case 0
                        ' Input Layer
                        If Not pGPValue.IsEmpty() Then
                            If pGPUtilities.Exists(pGPValue) Then
                                If pGPUtilities.Exists(pGPValue) Then
                                    valPath = pGPValue.GetAsText()
                                    If valPath.Contains("%") Then valPath = ET_Utils.ET_DecodeVars(valPath)
                                    pLastInputValue = pGPValue
                                End If
                            End If
                            'Create a clone of the Gpvalue of the layer parameter
                            pPropFieldName = pGPValue
                            'Qi into IGPvalue
                            pFieldValue = pPropFieldName.Clone
                        End If
                    ' Runs only when case 0 produced a clone and pTotNames holds text; it edits
                    ' the clone's field list, not the input parameter's value.
                    Case 1
                        ' Input field
                        If Not pFieldValue Is Nothing And Not pTotNames = String.Empty Then
                            'Open Input Table
                            Dim pTable As IDETable = pGPUtilities.DecodeDETable(pFieldValue)
                            valPath = pGPValue.GetAsText()
                            'Open Field Edit
                            Dim pFieldsEdit As IFieldsEdit = pTable.Fields
                            'Find the duplicates field
                            Dim fldIndex As Integer = pFieldsEdit.FindField("ET_Dup")

                            'Create New Field
                            If fldIndex = -1 Then
                                ' FindField returns -1 when the marker field is absent. Only then
                                ' is an integer ET_DUP field appended, so validating a table that
                                ' already has it adds no second copy.
                                Dim pNewField As IFieldEdit = New Field
                                pNewField.Name = "ET_DUP"
                                pNewField.Type = esriFieldType.esriFieldTypeInteger
                                'Add Field
                                pFieldsEdit.AddField(pNewField)
                            End If
                            'Output
                            Dim pTableOut As IGPParameter = paramvalues.Element(3)
                            ' Writing the edited fields back before packing is what makes the
                            ' output parameter show the new field.
                            pTable.Fields = pFieldsEdit
                            Call pGPUtilities.PackGPValue(pFieldValue, pTableOut)
                        End If
                    Case 2
                        ' Mark option
                    Case 3
                        ' Case 3 is the derived output; its text is kept in pTotNames when it has
                        ' a value.
                        If Not pGPValue.IsEmpty() Then
                            pTotNames = pGPValue.GetAsText()
                        End If

                End Select
            Next i
            Return pMessages
        Catch
            ' An exception becomes an error message instead of propagating, and the messages
            ' gathered so far are still returned.
            pMessages.AddError(2, "EH " & Err.Description & " Validate")
            Return pMessages
        End Try
    End Function

    ''' <summary>
    ''' Reads the parameters by position from the runtime values, unpacking model variables first.
    ''' It then calls ET_MarkDuplicates2 with the feature class, the field text, the mark flag and
    ''' the marker field name ET_DUP.
    ''' </summary>
    Private Sub IGPFunction_Execute(ByVal paramvalues As ESRI.ArcGIS.esriSystem.IArray, ByVal trackcancel As ESRI.ArcGIS.esriSystem.ITrackCancel, ByVal envMgr As ESRI.ArcGIS.Geoprocessing.IGPEnvironmentManager, ByVal message As ESRI.ArcGIS.Geodatabase.IGPMessages) Implements ESRI.ArcGIS.Geoprocessing.IGPFunction.Execute
        Dim pFeatCls As IFeatureClass = Nothing
        'Return value
        Dim retFlg As Boolean
        Try
            pArray = paramvalues
            Dim pParam As IGPParameter = pArray.Element(0)
            pGPValue = pParam.Value
            'Get Feature Class
            If TypeOf pGPValue Is IGPVariable Then
                pGPValue = pGPUtilities.UnpackGPValue(pGPValue)
            End If
            Dim pQueryFilter As IQueryFilter = Nothing
            ' Fills pFeatCls, and a query filter, from the layer value; only the feature class is
            ' used afterwards.
            pGPUtilities.DecodeFeatureLayer(pGPValue, pFeatCls, pQueryFilter)
            'Get field name
            pParam = pArray.Element(1)
            pGPValue = pParam.Value
            If TypeOf pGPValue Is IGPVariable Then
                pGPValue = pGPUtilities.UnpackGPValue(pGPValue)
            End If
            ' The text of parameter 1, the chosen field, is what goes into strMarkOption and on to
            ' ET_MarkDuplicates2.
            Dim strMarkOption As String = pGPValue.GetAsText()
            pParam = pArray.Element(2)
            pGPValue = pParam.Value
            ' Unpack the value if it is a variable
            If TypeOf pGPValue Is IGPVariable Then
                pGPValue = pGPUtilities.UnpackGPValue(pGPValue)
            End If
            'Check Mark Option
            Dim Like_SP As Boolean
            ' Like_SP is True only for the exact text ID. For example, Count gives False, and a
            ' blank option has length 0 and also gives False.
            If Len(pGPValue.GetAsText()) = 0 Then
                Like_SP = False
            Else
                If pGPValue.GetAsText() = "ID" Then
                    Like_SP = True
                Else
                    Like_SP = False
                End If
            End If

            Dim sFieldName As String = String.Empty
            ' A False return becomes a geoprocessing error and the method stops; a True return
            ' adds nothing to message.
            retFlg = ZZFrom114.ET_MarkDuplicates2(pFeatCls, strMarkOption, Like_SP, "ET_DUP")
            ' Check the return value
            If Not retFlg Then
                message.AddError(2, "Error occured in Polygon Coordinates function " & sFieldName)
                Exit Sub
            End If

        Catch
            ' Exceptions from decoding or marking are logged with error code 2 rather than raised
            ' to the caller.
            message.AddError(2, "Polygon Coordinates error: " & Err.Description)
        End Try
    End Sub

End Class
