' Keeps named property entries as CPStructure values in a HybridDictionary, each holding a value,
' a DbType, a metadata column, an XML tag and an assigned flag. SetProperty validates and stores a
' value, replacing any earlier entry while carrying over its column and tag. The SetMetadata and
' SetXMLTag methods describe entries without marking them assigned. GetProperty and HasValue read
' entries back, and AppendXMLNode writes one entry as an element into an XmlDocument. Option
' Compare Text makes InStr and = string comparisons in this file case-insensitive, but dictionary
' key lookups are not affected.
Option Compare Text

Imports System.Xml
Imports System.Collections.Specialized
Imports Albezo.Base.UIBase
Imports Albezo.Base.CommonServices
Imports Albezo.Base.BusinessBase

Public Class CPVariable
	Inherits HybridDictionary
	Private Const _mVersion As String = "15.00"

	''' <summary>
	''' Stored and returned by the Entity property only; nothing else in this class reads it.
	''' </summary>
	Private _Entity As CPEntity

#Region " Properties "


	Public Property Entity() As CPEntity
		Get
			Entity = _Entity
		End Get
		Set(ByVal value As CPEntity)
			_Entity = value
		End Set
	End Property

	''' <summary>
	''' A missing key yields a fresh CPStructure that is not stored, so reads of an absent entry see
	''' default fields instead of failing; the setter adds the key or overwrites it.
	''' </summary>
	Default Overloads Property Item(ByVal key As String) As CPStructure
		Get
			Dim buf As Object
			buf = MyBase.Item(key)
			If IsNothing(buf) Then
				Return New CPStructure
			Else
				Return CType(buf, CPStructure)
			End If

		End Get
		Set(ByVal Value As CPStructure)
			MyBase.Item(key) = Value
		End Set

	End Property

#End Region

#Region " Methods "

	''' <summary>
	''' HybridDictionary.Add throws on a key that is already present, which is why both SetProperty
	''' overloads remove the old entry before adding.
	''' </summary>
	Overloads Sub Add(ByVal key As String, ByVal value As CPStructure)
		MyBase.Add(key, value)

	End Sub

	Overloads Function Contains(ByVal key As String) As Boolean
		Contains = MyBase.Contains(key)

	End Function
	''' <summary>
	''' With checkValue True, an entry counts only if it exists and ValueAssigned is set, so entries
	''' created by SetMetadata or SetXMLTag alone fail this test.
	''' </summary>
	Overloads Function Contains(ByVal key As String, ByVal checkValue As Boolean) As Boolean
		If checkValue = False Then
			Contains = MyBase.Contains(key)
		Else
			If MyBase.Contains(key) AndAlso Item(key).ValueAssigned = True Then
				Contains = True
			Else
				Contains = False
			End If
		End If
	End Function

	''' <summary>
	''' Does nothing when value is Nothing unless bNullable is True. Example: SetProperty("Amount",
	''' DbType.Decimal, 5) on a new key stores tag "Amount" and an empty column. A later call with
	''' value 7 and metadataColumn "AMT" sets the column to "AMT" and keeps the tag "Amount".
	''' </summary>
	Overloads Sub SetProperty(ByVal propertyName As String, ByVal dataType As DbType, ByVal value As Object, Optional ByVal metadataColumn As String = "", Optional ByVal xmlTag As String = "", Optional ByVal bNullable As Boolean = False)

		If bNullable OrElse Not (value Is Nothing) Then
			Dim buf As CPStructure = New CPStructure
			Dim retCode As Integer

			' A nonzero code, which is -398 when a string contains "|", is passed to
			' ApiException.SetError with the property name in brackets.
			retCode = validateData(dataType, value)
			If retCode <> 0 Then
				Dim cpException As New ApiException
				cpException.SetError(retCode, "[" & propertyName & "]", True, "")
				cpException.Dispose()
			End If

			' The entry is rebuilt from scratch: only the old column and tag carry over, and any
			' other field, such as IgnoreMetadataCheck, takes its New CPStructure default.
			If Contains(propertyName) Then
				Dim mMetaDataColumn As String = Item(propertyName).cpMetadataColumn
				Dim mXMLTag As String = Item(propertyName).cpXMLTag
				Remove(propertyName)

				buf.cpAlias = propertyName
				buf.cpDataType = dataType
				buf.cpValue = value
				If Len(metadataColumn) > 0 Then
					buf.cpMetadataColumn = metadataColumn
				Else
					buf.cpMetadataColumn = mMetaDataColumn
				End If
				If Len(xmlTag) > 0 Then
					buf.cpXMLTag = xmlTag
				Else
					buf.cpXMLTag = mXMLTag
				End If
			Else
				buf.cpAlias = propertyName
				buf.cpDataType = dataType
				buf.cpValue = value
				' A new entry takes the column as given, even if it is empty, and falls back to
				' the property name for its tag.
				buf.cpMetadataColumn = metadataColumn
				If Len(xmlTag) > 0 Then
					buf.cpXMLTag = xmlTag
				Else
					buf.cpXMLTag = propertyName
				End If
			End If

			' Marking the entry assigned is what makes HasValue and Contains(key, True) report it.
			buf.ValueAssigned = True
			'Add buf to the collection
			Add(propertyName, buf)
		End If

	End Sub

	''' <summary>
	''' Identity overload: it always stores DbType.Object and checks Id, Name and AlternateName for
	''' "|" instead of checking the value as a string.
	''' </summary>
	Overloads Sub SetProperty(ByVal propertyName As String, ByVal value As Identity, Optional ByVal metadataColumn As String = "", Optional ByVal xmlTag As String = "")

		If Not value Is Nothing Then
			Dim buf As CPStructure = New CPStructure
			Dim retCode As Integer

			retCode = validateData(DbType.Object, value, True)
			If retCode <> 0 Then
				Dim cpException As New ApiException
				cpException.SetError(retCode, "[" & propertyName & "]", True, "")
			End If

			If Contains(propertyName) Then
				Dim mMetaDataColumn As String = Item(propertyName).cpMetadataColumn
				Dim mXMLTag As String = Item(propertyName).cpXMLTag
				Remove(propertyName)

				buf.cpAlias = propertyName
				buf.cpDataType = DbType.Object
				buf.cpValue = value
				If metadataColumn.Length > 0 Then
					buf.cpMetadataColumn = metadataColumn
				Else
					buf.cpMetadataColumn = mMetaDataColumn
				End If
				If xmlTag.Length > 0 Then
					buf.cpXMLTag = xmlTag
				Else
					buf.cpXMLTag = mXMLTag
				End If
			Else
				buf.cpAlias = propertyName
				buf.cpDataType = DbType.Object
				buf.cpValue = value
				buf.cpMetadataColumn = metadataColumn
				If Len(xmlTag) > 0 Then
					buf.cpXMLTag = xmlTag
				Else
					buf.cpXMLTag = propertyName
				End If
			End If

			buf.ValueAssigned = True
			'Add buf to the collection
			Add(propertyName, buf)
		End If

	End Sub

	''' <summary>
	''' Returns Nothing both for a missing key and for an entry whose value is Nothing, so callers
	''' cannot tell the two apart.
	''' </summary>
	Function GetProperty(ByVal propertyName As String) As Object
		GetProperty = Nothing

		If Contains(propertyName) Then
			If Not Item(propertyName).cpValue Is Nothing Then
				Return Item(propertyName).cpValue
			End If
		End If
	End Function

	''' <summary>
	''' On an existing entry only the column changes; a new entry gets the name as its tag and stays
	''' unassigned, so HasValue is False for it.
	''' </summary>
	Public Sub SetMetadata(ByVal propertyName As String, ByVal metadataColumn As String)
		Dim buf As CPStructure
		If Contains(propertyName) Then
			buf = Item(propertyName)
			buf.cpMetadataColumn = metadataColumn
			Item(propertyName) = buf
		Else
			buf = New CPStructure
			buf.cpAlias = propertyName
			buf.cpMetadataColumn = metadataColumn
			buf.cpXMLTag = propertyName
			Add(propertyName, buf)
		End If

	End Sub

	''' <summary>
	''' Sets the column and XML tag of an entry and keeps its data type, which the value's
	''' SetProperty gives (the identity properties register themselves this way).
	''' </summary>
	Public Sub SetMetadata(ByVal propertyName As String, ByVal metadataColumn As String, ByVal xmlTag As String)
		Dim buf As CPStructure
		If Contains(propertyName) Then
			buf = Item(propertyName)
			buf.cpMetadataColumn = metadataColumn
			buf.cpXMLTag = xmlTag
			Item(propertyName) = buf
		Else
			buf = New CPStructure
			buf.cpAlias = propertyName
			buf.cpMetadataColumn = metadataColumn
			buf.cpXMLTag = xmlTag
			Add(propertyName, buf)
		End If

	End Sub

	''' <summary>
	''' Unlike the three-argument form, this also overwrites the data type of an existing entry.
	''' </summary>
	Public Sub SetMetadata(ByVal propertyName As String, ByVal metadataColumn As String, ByVal xmlTag As String, ByVal dataType As DbType)
		Dim buf As CPStructure
		If Contains(propertyName) Then
			buf = Item(propertyName)
			buf.cpMetadataColumn = metadataColumn
			buf.cpXMLTag = xmlTag
			buf.cpDataType = dataType
			Item(propertyName) = buf
		Else
			buf = New CPStructure
			buf.cpAlias = propertyName
			buf.cpMetadataColumn = metadataColumn
			buf.cpXMLTag = xmlTag
			buf.cpDataType = dataType
			Add(propertyName, buf)
		End If

	End Sub

	''' <summary>
	''' Leaves the column of an existing entry as it was; a new entry keeps the CPStructure default
	''' column.
	''' </summary>
	Sub SetXMLTag(ByVal propertyName As String, ByVal xmlTag As String, ByVal dataType As DbType)
		Dim buf As CPStructure
		If Contains(propertyName) Then
			buf = Item(propertyName)
			buf.cpXMLTag = xmlTag
			buf.cpDataType = dataType
			Item(propertyName) = buf
		Else
			buf = New CPStructure
			buf.cpAlias = propertyName
			buf.cpXMLTag = xmlTag
			buf.cpDataType = dataType
			Add(propertyName, buf)
		End If

	End Sub

	''' <summary>
	''' Has no effect for a missing key and never creates an entry.
	''' </summary>
	Sub SetValueAssigned(ByVal propertyName As String, ByVal bValueAssigned As Boolean)
		Dim buf As CPStructure
		If Contains(propertyName) Then
			buf = Item(propertyName)
			buf.ValueAssigned = bValueAssigned
			Item(propertyName) = buf
		End If

	End Sub

	''' <summary>
	''' Sets IgnoreMetadataCheck on each entry stored at the time of the call; entries added later
	''' are not affected.
	''' </summary>
	Sub IgnoreAllMetadata()
		Dim buf As CPStructure

		For Each buf In Values()
			buf.IgnoreMetadataCheck = True
		Next
	End Sub


	Public Function HasValue(ByVal key As String) As Boolean

		HasValue = Contains(key, True)

	End Function

	''' <summary>
	''' Writes only when the document exists, the entry exists with a nonempty tag, parentName is
	''' nonempty, and either createEmptyNode is True or the entry has an assigned value; otherwise
	''' it returns silently.
	''' </summary>
	Public Overloads Sub AppendXMLNode(ByRef xmlDoc As XmlDocument, ByVal propertyName As String, Optional ByVal parentName As String = "root", Optional ByVal createEmptyNode As Boolean = False)
		Dim new_elem As XmlElement
		Dim parent As XmlNode

		If (Not xmlDoc Is Nothing AndAlso Contains(propertyName) AndAlso Item(propertyName).cpXMLTag.Length > 0) And parentName.Length > 0 AndAlso _
		  (createEmptyNode Or HasValue(propertyName)) Then
			' get the parent node
			If String.CompareOrdinal(parentName, "root") <> 0 Then
				' parentName is matched with XPath anywhere in the document and the first match is
				' used; if nothing matches, nothing is appended.
				parent = xmlDoc.SelectSingleNode("//" & parentName)
				If parent Is Nothing Then Exit Sub
			Else
				parent = xmlDoc.DocumentElement
			End If

			new_elem = xmlDoc.CreateElement(Item(propertyName).cpXMLTag)

			' Booleans are written as 1 or 0, Identity values as their Id, dates through CDate,
			' and every other type as the text of the value from COMUtility.Empty2DataTypeMini.
			If Item(propertyName).cpDataType = DbType.Boolean Then
				new_elem.InnerText = CStr(IIf(COMUtility.Empty2DataTypeMini(Item(propertyName).cpValue, Item(propertyName).cpDataType, COMUtility.CPEmptyGuidType.ReturnEmptyString), 1, 0))
			ElseIf Item(propertyName).cpDataType = DbType.Object Then
				If Not Item(propertyName).cpValue Is Nothing Then new_elem.InnerText = CType(Item(propertyName).cpValue, Identity).Id
			ElseIf Item(propertyName).cpDataType = DbType.DateTime Then
				new_elem.InnerText = CStr(CDate(COMUtility.Empty2DataTypeMini(Item(propertyName).cpValue, Item(propertyName).cpDataType, COMUtility.CPEmptyGuidType.ReturnEmptyString).ToString))
			Else
				new_elem.InnerText = COMUtility.Empty2DataTypeMini(Item(propertyName).cpValue, Item(propertyName).cpDataType, COMUtility.CPEmptyGuidType.ReturnEmptyString).ToString
			End If

			parent.AppendChild(new_elem)
		End If
	End Sub
	''' <summary>
	''' Unlike the overload above, this skips the assigned check and has no Identity or DateTime
	''' branch, so those values go through the general ToString path.
	''' </summary>
	Public Overloads Sub AppendXMLNode(ByVal xmlDoc As XmlDocument, ByVal propertyName As String, ByRef parentNode As XmlNode)
		Dim new_elem As XmlElement

		If Not xmlDoc Is Nothing And Contains(propertyName) AndAlso Item(propertyName).cpXMLTag.Length > 0 And Not parentNode Is Nothing Then
			new_elem = xmlDoc.CreateElement(Item(propertyName).cpXMLTag)
			If Item(propertyName).cpDataType = DbType.Boolean Then
				new_elem.InnerText = CStr(IIf(COMUtility.Empty2DataTypeMini(Item(propertyName).cpValue, Item(propertyName).cpDataType, COMUtility.CPEmptyGuidType.ReturnEmptyString), 1, 0))
			Else
				new_elem.InnerText = COMUtility.Empty2DataTypeMini(Item(propertyName).cpValue, Item(propertyName).cpDataType, COMUtility.CPEmptyGuidType.ReturnEmptyString).ToString

			End If
			parentNode.AppendChild(new_elem)
		End If
	End Sub

#End Region
	''' <summary>
	''' Returns -398 when the pipe character appears in a string value, or in an identity's Id, Name
	''' or AlternateName checked in that order, and 0 otherwise. Example: DbType.String "a|b" gives
	''' -398, and DbType.Int32 gives 0.
	''' </summary>
	Private Function validateData(ByVal dataType As DbType, ByVal value As Object, Optional ByVal isIdentity As Boolean = False) As Integer
		Dim errCode As Integer = 0

		Select Case dataType
			Case DbType.Object
				If isIdentity Then
					If Len(value.Id) > 0 AndAlso InStr(value.Id, "|") > 0 Then
						errCode = -398
					Else
						If Len(value.Name) > 0 AndAlso InStr(value.Name, "|") > 0 Then
							errCode = -398
						Else
							If Len(value.AlternateName) > 0 AndAlso InStr(value.AlternateName, "|") > 0 Then
								errCode = -398
							End If
						End If
					End If
				End If

			Case DbType.String
				If InStr(value, "|") > 0 Then
					errCode = -398
				End If
		End Select

		Return errCode
	End Function

End Class
