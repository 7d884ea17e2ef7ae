' Holds the parse state for one ug_inspect run: the flags seen, the pending filename and path, the
' target table, and the names already recorded.
Imports System.Collections.Hashtable
Imports CalroTec

Public Class MReferences

    Public Property hasWaveData() As Boolean
    Public Property isFamily() As Boolean
    Public Property extRefFilename() As String
    Public Property extRefPath() As String
    Public Property ModelFullName() As String
    Public Property fct() As CFieldCollectionTable
    Public Property ModelName() As String
    Public Property ModelName2() As String
    Public Property externalReferencesList() As Hashtable
End Class
