' Gathers reference information for a model into the shared m_RootCollection, either from a script
' engine macro or by building documents from per-extension transactions. RefGetAll and
' GetRefConfigInfo each reset m_RootCollection, look up the engine and method for the model's
' extension and run the macro through utilities.RunMacro2. RefGetAll stores the macro's children
' unchanged, while GetRefConfigInfo converts each child through createTargetDocuments2. When no
' structure matches the extension, both fall back to converting the input document tree itself
' with the recursive createTargetDocuments or createTargetDocuments2. RefSetPath only runs its
' macro and keeps no result.
Imports System
Imports System.Linq
Imports SolmeTro
Imports CalroTec
Imports XPlmComLog

Module MSave

    ''' <summary>
    ''' Output of the last RefGetAll or GetRefConfigInfo call. Both replace it with a new empty
    ''' collection on entry, so documents from one call do not carry into the next, and a call that
    ''' fails midway leaves it partly filled.
    ''' </summary>
    Public m_RootCollection As CalroTec.IXPlmDocumentCollection

#Region "references"

    Public Function RefGetAll(ByVal pInput As CalroTec.IXPlmDocument) As Boolean
        Try
            ' The reset happens before anything else, so even an early exit with no ModelFullName
            ' leaves an empty collection rather than the previous call's documents.
            m_RootCollection = New CalroTec.CXPlmDocumentCollection
            logStart(System.Reflection.MethodBase.GetCurrentMethod, 2)

            If pInput IsNot Nothing Then
                Dim pModelFullName As String = pInput.ParameterList.FieldCollection.getItemByName2("ModelFullName")
                log(2, "ModelFullName '" + pModelFullName + "' was found")

                If Not String.IsNullOrEmpty(pModelFullName) Then
                    ' get the Scriptengine for this type
                    Dim pModelExtension As String = utilities.GetExtension(pModelFullName)

                    Dim lExtensionList As CalroTec.IParameterList = utilities.GetXmlParameterList(transactionFile, "getScriptengineAndMethod_RefGetAll", Nothing)
                    Dim lExtensionStructure As CalroTec.IStructure = lExtensionList.getStructure(pModelExtension)
                    log(2, "read transaction 'getScriptengineAndMethod_RefGetAll':", lExtensionList)

                    If lExtensionStructure IsNot Nothing Then
                        Dim lScriptengine As String = lExtensionStructure.FieldCollection.getItemByName2("ScripteEngine")
                        Dim lMethod As String = lExtensionStructure.FieldCollection.getItemByName2("Method")

                        Dim lResult As CalroTec.IXPlmDocument = New CalroTec.CXPlmDocument
                        lResult.ParameterList = New CalroTec.CParameterList

                        If Not String.IsNullOrEmpty(lScriptengine) AndAlso Not String.IsNullOrEmpty(lMethod) Then
                            log(2, "start traverse with '" + lScriptengine + "' and Method '" + lMethod + "'")
                            utilities.RunMacro2(lScriptengine, lMethod, pInput, lResult)

                            checkResult(lResult)
                            log(2, "end traverse with '" + lScriptengine + "' and Method '" + lMethod + "' end")
                        End If

                        ' Each child the macro placed in lResult is added unchanged and in
                        ' collection order. A missing or empty Children collection, including when
                        ' no macro ran because the engine or method was empty, only logs.
                        If lResult.Children IsNot Nothing AndAlso lResult.Children.Count > 0 Then
                            For Each child As CalroTec.IXPlmDocument In lResult.Children
                                If m_RootCollection Is Nothing Then
                                    m_RootCollection = New CalroTec.CXPlmDocumentCollection
                                End If
                                m_RootCollection.Add(child)
                            Next

                        Else
                            log(2, "no children exist")
                        End If
                    Else
                        ' With no structure for this extension, the input tree itself is converted
                        ' through the getRefGetAllData_ transactions. Only the root of that
                        ' converted tree is added, as a single entry carrying its children.
                        Dim ltarget As CalroTec.IXPlmDocument = createTargetDocuments(pInput)
                        If m_RootCollection Is Nothing Then
                            m_RootCollection = New CalroTec.CXPlmDocumentCollection
                        End If
                        m_RootCollection.Add(ltarget)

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
    ''' Runs the reference-replacing macro configured for the model's extension and discards its
    ''' result after checkResult. Unlike RefGetAll it has no fallback, so an unmatched extension
    ''' does nothing and still returns True.
    ''' </summary>
    Friend Function RefSetPath(ByVal pInput As CalroTec.IXPlmDocument) As Boolean
        Try
            logStart(System.Reflection.MethodBase.GetCurrentMethod, 2)

            If pInput IsNot Nothing Then
                Dim pModelFullName As String = pInput.ParameterList.FieldCollection.getItemByName2("ModelFullName")
                log(2, "ModelFullName '" + pModelFullName + "' was found")

                If Not String.IsNullOrEmpty(pModelFullName) Then
                    ' get the Scriptengine for this type
                    Dim pModelExtension As String = utilities.GetExtension(pModelFullName)

                    Dim lExtensionList As CalroTec.IParameterList = utilities.GetXmlParameterList(transactionFile, "getScriptengineAndMethod_RefSetPath", Nothing)
                    Dim lExtensionStructure As CalroTec.IStructure = lExtensionList.getStructure(pModelExtension)
                    log(2, "read transaction 'getScriptengineAndMethod_RefSetPath':", lExtensionList)

                    If lExtensionStructure IsNot Nothing Then
                        Dim lScriptengine As String = lExtensionStructure.FieldCollection.getItemByName2("ScripteEngine")
                        Dim lMethod As String = lExtensionStructure.FieldCollection.getItemByName2("Method")

                        ' no result used
                        Dim lResult As CalroTec.IXPlmDocument = New CalroTec.CXPlmDocument
                        lResult.ParameterList = New CalroTec.CParameterList

                        If Not String.IsNullOrEmpty(lScriptengine) AndAlso Not String.IsNullOrEmpty(lMethod) Then
                            log(2, "start replace refs with '" + lScriptengine + "' and Method '" + lMethod + "'")
                            utilities.RunMacro2(lScriptengine, lMethod, pInput, lResult)

                            checkResult(lResult)
                            log(2, "end replace refs with '" + lScriptengine + "' and Method '" + lMethod + "' end")
                        End If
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

#End Region

    ''' <summary>
    ''' Builds a mirror of the source tree in which each node's parameter list comes from the
    ''' transaction getRefGetAllData_ plus that node's own extension, read with the node passed as
    ''' the source document. Children are converted depth-first and added in their original order.
    ''' For example, a root with two children, each holding one child, becomes a root with two
    ''' converted children, each holding one converted child. A missing transaction at any depth
    ''' throws, and each level rethrows it until RefGetAll's handler returns False.
    ''' </summary>
    Private Function createTargetDocuments(ByVal aSource As CalroTec.IXPlmDocument) As CalroTec.IXPlmDocument
        Try
            logStart(System.Reflection.MethodBase.GetCurrentMethod, 2)
            log(2, "Source:", aSource.ParameterList)

            Dim pModelFullName As String = aSource.ParameterList.FieldCollection.getItemByName2("ModelFullName")
            Dim pModelExtension As String = utilities.GetExtension(pModelFullName)

            Dim lResult As CalroTec.IXPlmDocument = Nothing

            ' The extension is taken per node, so a tree that mixes file types needs a
            ' getRefGetAllData_ transaction for each extension present.
            Dim lTargetList As CalroTec.IParameterList = utilities.GetXmlParameterList(transactionFile, "getRefGetAllData_" + pModelExtension, aSource)

            If lTargetList Is Nothing Then Throw New Exception("transaction '" + "getRefGetAllData_" + pModelExtension + "' does not exist, check transactionfile")
            log(2, "Target:", lTargetList)
            lResult = New CalroTec.CXPlmDocument
            lResult.ParameterList = lTargetList

            If aSource.Children IsNot Nothing Then
                For Each child As CalroTec.IXPlmDocument In aSource.Children
                    Dim eleTarget = createTargetDocuments(child)

                    If eleTarget IsNot Nothing Then
                        ' The Children collection is created only when the first converted child
                        ' arrives, so a leaf source leaves the result's Children as CXPlmDocument
                        ' initializes it.
                        If lResult.Children Is Nothing Then lResult.Children = New CalroTec.CXPlmDocumentCollection
                        lResult.Children.Add(eleTarget)
                    End If
                Next
            End If
            Return lResult
        Catch ex As Exception
            Throw ' if error in lower level, terminate everything
        Finally
            logEnd(2)
        End Try
    End Function

    ''' <summary>
    ''' Works like RefGetAll, but every macro child, and the input itself in the fallback, passes
    ''' through createTargetDocuments2. Each stored document therefore carries parameter lists from
    ''' the getRefConfigInfo_ transactions rather than the macro's raw output.
    ''' </summary>
    Friend Function GetRefConfigInfo(ByVal pInput As CalroTec.IXPlmDocument) As Boolean
        Try
            m_RootCollection = New CalroTec.CXPlmDocumentCollection
            logStart(System.Reflection.MethodBase.GetCurrentMethod, 2)

            If pInput IsNot Nothing Then
                Dim pModelFullName As String = pInput.ParameterList.FieldCollection.getItemByName2("ModelFullName")
                log(2, "ModelFullName '" + pModelFullName + "' was found")

                If Not String.IsNullOrEmpty(pModelFullName) Then
                    ' get the Scriptengine for this type
                    Dim pModelExtension As String = utilities.GetExtension(pModelFullName)

                    Dim lExtensionList As CalroTec.IParameterList = utilities.GetXmlParameterList(transactionFile, "getScriptengineAndMethod_GetRefConfigInfo", Nothing)
                    Dim lExtensionStructure As CalroTec.IStructure = lExtensionList.getStructure(pModelExtension)
                    log(2, "read transaction 'getScriptengineAndMethod_GetRefConfigInfo':", lExtensionList)

                    If lExtensionStructure IsNot Nothing Then
                        Dim lScriptengine As String = lExtensionStructure.FieldCollection.getItemByName2("ScripteEngine")
                        Dim lMethod As String = lExtensionStructure.FieldCollection.getItemByName2("Method")

                        Dim lResult As CalroTec.IXPlmDocument = New CalroTec.CXPlmDocument
                        lResult.ParameterList = New CalroTec.CParameterList

                        If Not String.IsNullOrEmpty(lScriptengine) AndAlso Not String.IsNullOrEmpty(lMethod) Then
                            log(2, "start traverse with '" + lScriptengine + "' and Method '" + lMethod + "'")
                            utilities.RunMacro2(lScriptengine, lMethod, pInput, lResult)

                            checkResult(lResult)
                            log(2, "end traverse with '" + lScriptengine + "' and Method '" + lMethod + "' end")
                        End If

                        If lResult.Children IsNot Nothing AndAlso lResult.Children.Count > 0 Then
                            For Each child As CalroTec.IXPlmDocument In lResult.Children
                                ' A conversion failure on any child ends the loop. The children
                                ' added before it stay in m_RootCollection, and the function
                                ' returns False through errorhandler.
                                Dim ltarget As CalroTec.IXPlmDocument = createTargetDocuments2(child)

                                If m_RootCollection Is Nothing Then
                                    m_RootCollection = New CalroTec.CXPlmDocumentCollection
                                End If
                                m_RootCollection.Add(ltarget)
                            Next

                        Else
                            log(2, "no children exist")
                        End If
                    Else
                        ' The fallback converts the whole input tree and adds its root as the only
                        ' entry, matching the RefGetAll fallback but with getRefConfigInfo_
                        ' transactions.
                        Dim ltarget As CalroTec.IXPlmDocument = createTargetDocuments2(pInput)
                        If m_RootCollection Is Nothing Then
                            m_RootCollection = New CalroTec.CXPlmDocumentCollection
                        End If
                        m_RootCollection.Add(ltarget)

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
    ''' Follows the same recursion as createTargetDocuments, but each node's parameter list comes
    ''' from getRefConfigInfo_ plus that node's own extension. A transaction missing for any node
    ''' aborts the whole tree, and the caller's handler catches the rethrown exception.
    ''' </summary>
    Private Function createTargetDocuments2(ByVal aSource As CalroTec.IXPlmDocument) As CalroTec.IXPlmDocument
        Try
            logStart(System.Reflection.MethodBase.GetCurrentMethod, 2)
            log(2, "Source:", aSource.ParameterList)

            Dim pModelFullName As String = aSource.ParameterList.FieldCollection.getItemByName2("ModelFullName")
            Dim pModelExtension As String = utilities.GetExtension(pModelFullName)

            Dim lResult As CalroTec.IXPlmDocument = Nothing

            Dim lTargetList As CalroTec.IParameterList = utilities.GetXmlParameterList(transactionFile, "getRefConfigInfo_" + pModelExtension, aSource)

            ' The message names the full transaction, the prefix followed by the extension, so the
            ' missing entry in transactionFile can be identified from the log.
            If lTargetList Is Nothing Then Throw New Exception("transaction '" + "getRefConfigInfo_" + pModelExtension + "' does not exist, check transactionfile")
            log(2, "Target:", lTargetList)
            lResult = New CalroTec.CXPlmDocument
            lResult.ParameterList = lTargetList

            If aSource.Children IsNot Nothing Then
                For Each child As CalroTec.IXPlmDocument In aSource.Children
                    Dim eleTarget = createTargetDocuments2(child)

                    If eleTarget IsNot Nothing Then
                        If lResult.Children Is Nothing Then lResult.Children = New CalroTec.CXPlmDocumentCollection
                        lResult.Children.Add(eleTarget)
                    End If
                Next
            End If
            Return lResult
        Catch ex As Exception
            Throw ' if error in lower level, terminate everything
        Finally
            logEnd(2)
        End Try
    End Function

End Module
