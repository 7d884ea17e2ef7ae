Imports PDMPSolidEdgeScriptengine
Imports System.Runtime.InteropServices

Namespace Global.CalroTec
	''' <summary>
	''' Collection of documents
	''' </summary>
	<ComImport()> <Guid("CAC15620-161D-4DCE-AB64-D688350384DC")> Public Interface IXPlmDocumentCollection
		Inherits System.Collections.IEnumerable
		''' <summary>
		''' Add document to collection
		''' </summary>
		''' <param name="pVal">Document to add</param>
		<DispId(1)> Sub Add(<[In](), MarshalAs(UnmanagedType.Interface)> ByVal pVal As IXPlmDocument)
		''' <summary>
		''' Remove document form collection
		''' </summary>
		''' <param name="n">Index of document to remove</param>
		''' <returns>Removed document</returns>
		<DispId(2)> Function Remove(<[In]()> ByVal n As Integer) As <MarshalAs(UnmanagedType.Interface)> IXPlmDocument
		''' <summary>
		''' Get count of documents in collection
		''' </summary>
		<DispId(1610743813)> ReadOnly Property Count() As Integer
		''' <summary>
		''' Get document in collection
		''' </summary>
		''' <param name="n">Document index</param>
		''' <returns>Document</returns>
		<DispId(0)> Default ReadOnly Property Item(<[In]()> ByVal n As Integer) As <MarshalAs(UnmanagedType.Interface)> IXPlmDocument
		''' <summary>
		''' Returns an enumerator that iterates through the collection
		''' </summary>
		''' <returns>Enumerator</returns>
		<DispId(-4)> Shadows Function GetEnumerator() As <MarshalAs(UnmanagedType.CustomMarshaler, MarshalType:="System.Runtime.InteropServices.CustomMarshalers.EnumeratorToEnumVariantMarshaler, CustomMarshalers, Version=4.0.0.0, Culture=neutral, PublicKeyToken=b03f5f7f11d50a3a")> System.Collections.IEnumerator
	End Interface

	''' <summary>
	''' Document in PLM
	''' </summary>
	<ComImport()> <Guid("F0461883-C557-482B-8792-01BC21E1D50A")> Public Interface IXPlmDocument
		''' <summary>
		''' Get document parameter list
		''' </summary>
		<DispId(1)> Property ParameterList As <MarshalAs(UnmanagedType.Interface)> IParameterList
		''' <summary>
		''' Get document child collection
		''' </summary>
		<DispId(2)> Property Children As <MarshalAs(UnmanagedType.Interface)> IXPlmDocumentCollection
		''' <summary>
		''' Create flat collection of document and all children
		''' </summary>
		<DispId(12)> Function Flat() As <MarshalAs(UnmanagedType.Interface)> IXPlmDocumentCollection
	End Interface

	''' <summary>
	''' Object field
	''' </summary>
	<ComImport()> <Guid("89C905ED-4C21-4719-A7D2-507D041D96A0")> Public Interface IField
		''' <summary>
		''' Get or set field name
		''' </summary>
		<DispId(1)> Property Name As <MarshalAs(UnmanagedType.BStr)> String
		''' <summary>
		''' Get or set field value
		''' </summary>
		<DispId(2)> Property Value As <MarshalAs(UnmanagedType.Struct)> Object
		''' <summary>
		''' Get field string value
		''' </summary>
		<DispId(6)> Function get_StringValue() As <MarshalAs(UnmanagedType.BStr)> String
	End Interface

	''' <summary>
	''' List of fields
	''' </summary>
	<ComImport()> <Guid("9471ACCC-40B5-422F-921C-9CFCF7F49686")> Public Interface IFieldCollection
		Inherits System.Collections.IEnumerable
		''' <summary>
		''' Add field to collection
		''' </summary>
		''' <param name="pVal">Field to add</param>
		<DispId(1)> Sub Add(<[In](), MarshalAs(UnmanagedType.Interface)> ByVal pVal As IField)
		''' <summary>
		''' Get field value by field name
		''' </summary>
		''' <param name="Name">Field name</param>
		''' <returns>Field value</returns>
		<DispId(3)> Function getItemByName(<[In](), MarshalAs(UnmanagedType.BStr)> ByVal Name As String) As <MarshalAs(UnmanagedType.Interface)> IField
		''' <summary>
		''' Information about list
		''' </summary>
		''' <returns>Information about list</returns>
		<DispId(4)> Function toString() As <MarshalAs(UnmanagedType.BStr)> String
		''' <summary>
		''' Update fields
		''' </summary>
		''' <param name="pData">Fields with new information</param>
		<DispId(8)> Sub Update(<[In](), MarshalAs(UnmanagedType.Interface)> ByVal pData As IFieldCollection)
		''' <summary>
		''' Update or add field in list
		''' </summary>
		''' <param name="pData">Field with new data</param>
		<DispId(9)> Sub Update2(<[In](), MarshalAs(UnmanagedType.Interface)> ByVal pData As IField)
		''' <summary>
		''' Get field string value by field name
		''' </summary>
		''' <param name="Name">Field name</param>
		''' <returns>Field string value</returns>
		<DispId(14)> Function getItemByName2(<[In](), MarshalAs(UnmanagedType.BStr)> ByVal Name As String) As <MarshalAs(UnmanagedType.BStr)> String
		''' <summary>
		''' Get count of fields in collection
		''' </summary>
		<DispId(1610743823)> ReadOnly Property Count() As Integer
		''' <summary>
		''' Get field by index
		''' </summary>
		''' <param name="n">Index of field</param>
		''' <returns>Field</returns>
		<DispId(0)> Default ReadOnly Property Item(<[In]()> ByVal n As Integer) As <MarshalAs(UnmanagedType.Interface)> IField
		''' <summary>
		''' Returns an enumerator that iterates through the collection
		''' </summary>
		''' <returns>Enumerator</returns>
		<DispId(-4)> Shadows Function GetEnumerator() As <MarshalAs(UnmanagedType.CustomMarshaler, MarshalType:="System.Runtime.InteropServices.CustomMarshalers.EnumeratorToEnumVariantMarshaler, CustomMarshalers, Version=4.0.0.0, Culture=neutral, PublicKeyToken=b03f5f7f11d50a3a")> System.Collections.IEnumerator
		''' <summary>
		''' Add pair name-value in collection
		''' </summary>
		''' <param name="Name">Pair name</param>
		''' <param name="Value">Pair value</param>
		<DispId(15)> Sub AddField(<[In](), MarshalAs(UnmanagedType.BStr)> ByVal Name As String, <[In](), MarshalAs(UnmanagedType.Struct)> ByVal Value As Object)
		''' <summary>
		''' Remove fields from collection by name
		''' </summary>
		''' <param name="Name">Fields names</param>
		<DispId(16)> Sub RemoveByName(<[In](), MarshalAs(UnmanagedType.BStr)> ByVal Name As String)
	End Interface

	''' <summary>
	''' Table
	''' </summary>
	<ComImport()> <Guid("F87E44E3-CE9F-42CC-AB81-D94085FA8897")> Public Interface ITable
		''' <summary>
		''' Get fields
		''' </summary>
		<DispId(2)> Property FieldCollectionTable As <MarshalAs(UnmanagedType.Interface)> IFieldCollectionTable
	End Interface

	''' <summary>
	''' Collection of tables
	''' </summary>
	<ComImport()> <Guid("93BA8CB5-1FA1-476C-9D81-F35D3036B7F1")> Public Interface ITableCollection
		Inherits System.Collections.IEnumerable
		''' <summary>
		''' Get table by name
		''' </summary>
		''' <param name="Name">Table name</param>
		''' <returns>Table</returns>
		<DispId(3)> Function getItemByName(<[In](), MarshalAs(UnmanagedType.BStr)> ByVal Name As String) As <MarshalAs(UnmanagedType.Interface)> ITable
		''' <summary>
		''' Add collection in existing collection
		''' </summary>
		''' <param name="pTableCollection">Collection to add</param>
		<DispId(7)> Sub Add2(<[In](), MarshalAs(UnmanagedType.Interface)> ByVal pTableCollection As ITableCollection)
		''' <summary>
		''' Get count of tables in collection
		''' </summary>
		<DispId(1610743820)> ReadOnly Property Count() As Integer
		''' <summary>
		''' Get Table by index
		''' </summary>
		<DispId(0)> Default ReadOnly Property Item(<[In]()> ByVal n As Integer) As <MarshalAs(UnmanagedType.Interface)> ITable
	End Interface

	''' <summary>
	''' Table field collection collection
	''' </summary>
	<ComImport()> <Guid("C76AB5D7-C2F7-4B5B-B324-A741FB94B318")> Public Interface IFieldCollectionTable
		Inherits System.Collections.IEnumerable
		''' <summary>
		''' Copy collection
		''' </summary>
		''' <returns>Copied collection</returns>
		<DispId(11)> Function clone() As <MarshalAs(UnmanagedType.Interface)> IFieldCollectionTable
		''' <summary>
		''' Update collection
		''' </summary>
		''' <param name="pFieldCollectionTable">Data to update</param>
		<DispId(12)> Sub Update(<[In](), MarshalAs(UnmanagedType.Interface)> ByVal pFieldCollectionTable As IFieldCollectionTable)
		''' <summary>
		''' Get count
		''' </summary>
		<DispId(1610743822)> ReadOnly Property Count() As Integer
		''' <summary>
		''' Get field collection
		''' </summary>
		<DispId(0)> Default ReadOnly Property Item(<[In]()> ByVal n As Integer) As <MarshalAs(UnmanagedType.Interface)> IFieldCollection
		''' <summary>
		''' Returns an enumerator that iterates through the collection
		''' </summary>
		''' <returns>Enumerator</returns>
		<DispId(-4)> Shadows Function GetEnumerator() As <MarshalAs(UnmanagedType.CustomMarshaler, MarshalType:="System.Runtime.InteropServices.CustomMarshalers.EnumeratorToEnumVariantMarshaler, CustomMarshalers, Version=4.0.0.0, Culture=neutral, PublicKeyToken=b03f5f7f11d50a3a")> System.Collections.IEnumerator
	End Interface

	''' <summary>
	''' Structure
	''' </summary>
	<ComImport()> <Guid("985CEDC1-0627-46EC-983A-FEC57540F3BF")> Public Interface IStructure
		''' <summary>
		''' Get or set structure name
		''' </summary>
		<DispId(1)> Property Name As <MarshalAs(UnmanagedType.BStr)> String
		''' <summary>
		''' Get or set structure fields
		''' </summary>
		<DispId(2)> Property FieldCollection As <MarshalAs(UnmanagedType.Interface)> IFieldCollection
	End Interface

	''' <summary>
	''' List of structures
	''' </summary>
	<ComImport()> <Guid("21951CA3-780D-4E47-9904-2B7BEC1DF422")> Public Interface IStructureCollection
		Inherits System.Collections.IEnumerable
		''' <summary>
		''' Add Structure to collection
		''' </summary>
		''' <param name="pVal">Structure to add</param>
		<DispId(1)> Sub Add(<[In](), MarshalAs(UnmanagedType.Interface)> ByVal pVal As IStructure)
		''' <summary>
		''' Get structure by name
		''' </summary>
		''' <param name="Name">Structure name</param>
		''' <returns>Structure</returns>
		<DispId(3)> Function getItemByName(<[In](), MarshalAs(UnmanagedType.BStr)> ByVal Name As String) As <MarshalAs(UnmanagedType.Interface)> IStructure
		''' <summary>
		''' Information about collection
		''' </summary>
		''' <returns>Information</returns>
		<DispId(4)> Function toString() As <MarshalAs(UnmanagedType.BStr)> String
		''' <summary>
		''' Add collection in existing collection
		''' </summary>
		''' <param name="pStructureCollection">Collection to add</param>
		<DispId(7)> Sub Add2(<[In](), MarshalAs(UnmanagedType.Interface)> ByVal pStructureCollection As IStructureCollection)
		''' <summary>
		''' Get collection count
		''' </summary>
		<DispId(1610743820)> ReadOnly Property Count() As Integer
		''' <summary>
		''' Get structure by index
		''' </summary>
		''' <param name="n">Structure index</param>
		''' <returns>Structure</returns>
		<DispId(0)> Default ReadOnly Property Item(<[In]()> ByVal n As Integer) As <MarshalAs(UnmanagedType.Interface)> IStructure
		''' <summary>
		''' Returns an enumerator that iterates through the collection
		''' </summary>
		''' <returns>Enumerator</returns>
		<DispId(-4)> Shadows Function GetEnumerator() As <MarshalAs(UnmanagedType.CustomMarshaler, MarshalType:="System.Runtime.InteropServices.CustomMarshalers.EnumeratorToEnumVariantMarshaler, CustomMarshalers, Version=4.0.0.0, Culture=neutral, PublicKeyToken=b03f5f7f11d50a3a")> System.Collections.IEnumerator
	End Interface

	''' <summary>
	''' Collection of fields, structures and tables
	''' </summary>
	<ComImport()> <Guid("6E3472B3-EF1C-4EB5-B6D0-F753CC7E0B0E")> Public Interface IParameterList
		''' <summary>
		''' Get parameter list field collection
		''' </summary>
		<DispId(1)> Property FieldCollection As <MarshalAs(UnmanagedType.Interface)> IFieldCollection
		''' <summary>
		''' Get parameter list structure collection
		''' </summary>
		<DispId(2)> Property StructureCollection As <MarshalAs(UnmanagedType.Interface)> IStructureCollection
		''' <summary>
		''' Get parameter list table collection
		''' </summary>
		<DispId(3)> Property TableCollection As <MarshalAs(UnmanagedType.Interface)> ITableCollection
		''' <summary>
		''' Information about collection structure
		''' </summary>
		''' <returns>Information</returns>
		<DispId(4)> Function toString() As <MarshalAs(UnmanagedType.BStr)> String
		''' <summary>
		''' Get field value from structure in structure colection
		''' </summary>
		''' <param name="fieldName">Field name</param>
		''' <param name="structureName">Structure name</param>
		''' <returns>Field</returns>
		<DispId(8)> Function getFieldFromStructureCollection(<[In](), MarshalAs(UnmanagedType.BStr)> ByVal fieldName As String, <[In](), MarshalAs(UnmanagedType.BStr)> ByVal structureName As String) As <MarshalAs(UnmanagedType.Interface)> IField
		''' <summary>
		''' Get table with specified name
		''' </summary>
		''' <param name="Name">Table name</param>
		''' <returns>Table</returns>
		<DispId(12)> Function getTable(<[In](), MarshalAs(UnmanagedType.BStr)> ByVal Name As String) As <MarshalAs(UnmanagedType.Interface)> ITable
		''' <summary>
		''' Get structure with specified name
		''' </summary>
		''' <param name="Name">Structure name</param>
		''' <returns>Structure</returns>
		<DispId(13)> Function getStructure(<[In](), MarshalAs(UnmanagedType.BStr)> ByVal Name As String) As <MarshalAs(UnmanagedType.Interface)> IStructure
	End Interface
End Namespace
