' Routes attribute read and write requests for a model to a script engine macro that is chosen by
' the model's file extension. It then reshapes what the read macro returns for later use. Both
' public functions take the ModelFullName field from the input document and derive its extension
' with utilities.GetExtension. They look up a structure of that name in a transaction read from
' transactionFile, and its ScripteEngine and Method fields name the macro that utilities.RunMacro2
' runs against the input and a fresh result document. AttribGet flattens the first child of that
' result into one structure per attribute through createTargetDocument and stores it in the shared
' m_Document field. Both functions catch any exception, pass it to errorhandler and return False,
' and otherwise return True.
Imports System
Imports SolmeTro
Imports CalroTec
Imports System.Reflection
Imports XPlmComLog

Module MAttributes

    ''' <summary>
    ''' Holds the flattened attribute document from the last AttribGet whose macro produced
    ''' children. AttribGet does not clear it on entry, so a call with an empty ModelFullName, an
    ''' unmatched extension or no children leaves the previous value in place.
    ''' </summary>
    Public m_Document As CalroTec.IXPlmDocument

    ''' <summary>
    ''' True signals only that no exception occurred. An empty ModelFullName or an extension with no
    ''' matching structure also returns True.
    ''' </summary>
    Public Function AttribGet(ByVal pInput As CalroTec.IXPlmDocument) As Boolean
        Try
            logStart(MethodBase.GetCurrentMethod, 2)

            Dim lResult As CalroTec.IXPlmDocument = Nothing

            If pInput IsNot Nothing Then
                ' An empty or missing ModelFullName skips all work, and the function falls
                ' straight through to Return True.
                Dim lModelFullName As String = pInput.ParameterList.FieldCollection.getItemByName2("ModelFullName")
                log(2, "ModelFullName '" + lModelFullName + "' was found")

                If Not String.IsNullOrEmpty(lModelFullName) Then
                    ' get the Scriptengine for this type
                    Dim lModelExtension As String = utilities.GetExtension(lModelFullName)

                    ' Structures are looked up by the extension string itself, so structure names
                    ' in the transaction must match exactly what GetExtension returns. If this
                    ' call yields Nothing, getStructure throws and the function returns False
                    ' through errorhandler.
                    Dim lExtensionList As CalroTec.IParameterList = utilities.GetXmlParameterList(transactionFile, "getScriptengineAndMethod_AttribGet", Nothing)
                    Dim lExtensionStructure As CalroTec.IStructure = lExtensionList.getStructure(lModelExtension)
                    log(2, "read transaction 'getScriptengineAndMethod_AttribGet':", lExtensionList)

                    If lExtensionStructure IsNot Nothing Then
                        ' The field is read under the name ScripteEngine, so the transaction must
                        ' spell it the same way or the engine is treated as empty.
                        Dim lScriptengine As String = lExtensionStructure.FieldCollection.getItemByName2("ScripteEngine")
                        Dim lMethod As String = lExtensionStructure.FieldCollection.getItemByName2("Method")

                        ' The result document and its empty parameter list are created whenever a
                        ' structure matches, even when the engine or method is empty and no macro
                        ' runs.
                        lResult = New CalroTec.CXPlmDocument
                        lResult.ParameterList = New CalroTec.CParameterList

                        If Not String.IsNullOrEmpty(lScriptengine) AndAlso Not String.IsNullOrEmpty(lMethod) Then
                            log(2, "start traverse with '" + lScriptengine + "' and Method '" + lMethod + "'")
                            ' The macro reads pInput and writes into lResult, and checkResult is
                            ' called on it before its children are used.
                            utilities.RunMacro2(lScriptengine, lMethod, pInput, lResult)

                            checkResult(lResult)
                            log(2, "end traverse with '" + lScriptengine + "' and Method '" + lMethod + "' end")
                        End If

                        If lResult IsNot Nothing AndAlso lResult.Children IsNot Nothing Then
                            ' Only the child at index 1 of the result's Children is converted; any
                            ' other children are ignored.
                            m_Document = createTargetDocument(lResult.Children(1))
                        End If

                    Else
                        log(2, "no extension structure was found")
                    End If
                End If
            End If
            Return True
        Catch ex As Exception
            errorhandler(ex)
            Return False
        Finally
            logEnd(2)
        End Try
    End Function

    ''' <summary>
    ''' Flattens a document's parameter list into one structure per field, named structure@field,
    ''' each holding mbsAttribName, moValue, moValueType and the flags mbFoundAtt and mbReadOnly set
    ''' to 0. For example, a structure Part with a Double field Weight of 2.5 yields structure
    ''' Part@Weight with mbsAttribName Weight, moValue 2.5 and moValueType VT_R8. Any exception is
    ''' rethrown, so AttribGet returns False and leaves m_Document unchanged.
    ''' </summary>
    Private Function createTargetDocument(ByVal aSource As CalroTec.IXPlmDocument) As CalroTec.IXPlmDocument
        Try
            logStart(MethodBase.GetCurrentMethod, 2)

            Dim lResult As CalroTec.IXPlmDocument = New CalroTec.CXPlmDocument
            Dim lParameterList As CalroTec.IParameterList = Nothing

            For Each lStructure As CalroTec.IStructure In aSource.ParameterList.StructureCollection
                log(3, String.Format("structure name = {0}", lStructure.Name))

                For Each lField As CalroTec.IField In lStructure.FieldCollection
                    log(3, String.Format("actual field is '{0}'", lField.Name))

                    Dim lNewStructure As CalroTec.IStructure = New CalroTec.CStructure
                    lNewStructure.Name = String.Format("{0}@{1}", lStructure.Name, lField.Name)
                    ' The parameter list is created lazily on the first field, so a source with no
                    ' fields yields a result whose ParameterList is never assigned here.
                    If lParameterList Is Nothing Then
                        lParameterList = New CalroTec.CParameterList
                        lResult.ParameterList = lParameterList
                    End If
                    lParameterList.StructureCollection.Add(lNewStructure)
                    log(3, String.Format("structure '{0}' was added to result", lNewStructure.Name))

                    lNewStructure.FieldCollection.AddField("mbsAttribName", lField.Name)

                    Try
                        ' GetType throws when the field value is Nothing, which sends control to
                        ' the Catch below before moValue is added. A null value therefore becomes
                        ' an empty string typed VT_BSTR.
                        Dim lValueType As Type = lField.Value.GetType()
                        lNewStructure.FieldCollection.AddField("moValue", lField.Value)
                        log(3, String.Format("moValue = {0}", lField.Value))

                        ' Matching is on the CLR type name, so Int16 and Int64 are reported as
                        ' VT_I4 just like Int32. Any unlisted type, such as Single or Decimal,
                        ' gets VT_UNKNOWN plus a warning at log level 2.
                        Select Case lValueType.Name
                            Case "String"
                                lNewStructure.FieldCollection.AddField("moValueType", "VT_BSTR")
                                log(3, String.Format("type = {0}", lField.Value.GetType().Name))
                            Case "Integer"
                                lNewStructure.FieldCollection.AddField("moValueType", "VT_I4")
                                log(3, String.Format("type = {0}", lField.Value.GetType().Name))
                            Case "Int16"
                                lNewStructure.FieldCollection.AddField("moValueType", "VT_I4")
                                log(3, String.Format("type = {0}", lField.Value.GetType().Name))
                            Case "Int32"
                                lNewStructure.FieldCollection.AddField("moValueType", "VT_I4")
                                log(3, String.Format("type = {0}", lField.Value.GetType().Name))
                            Case "Int64"
                                lNewStructure.FieldCollection.AddField("moValueType", "VT_I4")
                                log(3, String.Format("type = {0}", lField.Value.GetType().Name))
                            Case "Double"
                                lNewStructure.FieldCollection.AddField("moValueType", "VT_R8")
                                log(3, String.Format("type = {0}", lField.Value.GetType().Name))
                            Case "Boolean"
                                lNewStructure.FieldCollection.AddField("moValueType", "VT_BOOL")
                                log(3, String.Format("type = {0}", lField.Value.GetType().Name))
                            Case "DateTime"
                                lNewStructure.FieldCollection.AddField("moValueType", "VT_DATE")
                                log(3, String.Format("type = {0}", lField.Value.GetType().Name))
                            Case Else
                                lNewStructure.FieldCollection.AddField("moValueType", "VT_UNKNOWN")
                                log(3, String.Format("type = {0}", lField.Value.GetType().Name))
                                log(2, String.Format("Attention! Type {0} not explicitely defined!", lField.Value.GetType().Name))
                        End Select

                    Catch ex As Exception
                        lNewStructure.FieldCollection.AddField("moValue", "")
                        lNewStructure.FieldCollection.AddField("moValueType", "VT_BSTR")
                        log(3, String.Format("fallback to {0}", lField.Name))
                    End Try

                    ' Every generated structure ends with both flags at 0, whichever path the
                    ' value took above.
                    lNewStructure.FieldCollection.AddField("mbFoundAtt", 0)
                    lNewStructure.FieldCollection.AddField("mbReadOnly", 0)
                Next
            Next

            log(2, "Target:", lResult.ParameterList)
            Return lResult

        Catch ex As Exception
            Throw ' if error in lower level, terminate everything
        Finally
            logEnd(2)
        End Try
    End Function

    ''' <summary>
    ''' Runs the write macro configured for the model's extension in the
    ''' getScriptengineAndMethod_AttribSet transaction. The result document is only passed to
    ''' checkResult and then dropped, and nothing is stored in m_Document.
    ''' </summary>
    Public Function AttribSet(ByVal pInput As CalroTec.IXPlmDocument) As Boolean
        Try
            logStart(MethodBase.GetCurrentMethod, 2)

            If pInput IsNot Nothing Then
                Dim lModelFullName As String = pInput.ParameterList.FieldCollection.getItemByName2("ModelFullName")
                log(2, "ModelFullName '" + lModelFullName + "' was found")

                If Not String.IsNullOrEmpty(lModelFullName) Then
                    ' get the Scriptengine for this type
                    Dim lModelExtension As String = utilities.GetExtension(lModelFullName)

                    Dim lExtensionList As CalroTec.IParameterList = utilities.GetXmlParameterList(transactionFile, "getScriptengineAndMethod_AttribSet", Nothing)
                    Dim lExtensionStructure As CalroTec.IStructure = lExtensionList.getStructure(lModelExtension)
                    Dim lAttributes As CalroTec.ITable = lExtensionList.getTable("Attributes")
                    log(2, "read transaction 'getScriptengineAndMethod_AttribSet':", lExtensionList)

                    If lExtensionStructure IsNot Nothing Then
                        Dim lScriptengine As String = lExtensionStructure.FieldCollection.getItemByName2("ScripteEngine")
                        Dim lMethod As String = lExtensionStructure.FieldCollection.getItemByName2("Method")

                        ' no result used
                        Dim lResult As CalroTec.IXPlmDocument = New CalroTec.CXPlmDocument
                        lResult.ParameterList = New CalroTec.CParameterList

                        If Not String.IsNullOrEmpty(lScriptengine) AndAlso Not String.IsNullOrEmpty(lMethod) Then
                            log(2, "start traverse with '" + lScriptengine + "' and Method '" + lMethod + "'")
                            utilities.RunMacro2(lScriptengine, lMethod, pInput, lResult)

                            checkResult(lResult)
                            log(2, "end traverse with '" + lScriptengine + "' and Method '" + lMethod + "' end")
                        End If
                    Else
                        log(2, "no extension structure was found")
                    End If
                End If
            End If
            Return True
        Catch ex As Exception
            errorhandler(ex)
            Return False
        Finally
            logEnd(2)
        End Try
    End Function

End Module
