' Declares the row and status types used by the import code and provides database helpers that run
' through COMUtils.MainExecute with one shared connection string. The attachment helpers read the
' Attachment column of one KMAttachment row, either decoding it to text or streaming it to a file
' through CreateFile, and then delete that row, so a fetched attachment is gone afterwards.
' GetFullName asks the database function F_GetFullName to build a name. These helpers close any
' open recordset on failure and do not pass the error on; only CreateFile re-raises, so its caller
' skips the delete.
Option Strict Off
Option Explicit On

Imports System.Xml.XPath
Imports ADODB
Imports System.Text

Namespace ExportImport
Partial Friend Module ExportUtility
''' <summary>
''' cpNone (-1) lies outside the 0 to 2 range used for real outcomes.
''' </summary>
Public Enum esAction
  cpAdded = 0
  cpUpdated = 1
  cpRejected = 2
  cpNone = -1
End Enum

Public Structure STRUCT_ROW
  Dim sCustomerName As String
  Dim sCustomerId As String
  ''' <summary>
  ''' ImportFile stores same-name customer matches here, laid out (column, match), with columns 0 to
  ''' 6 in the order of its SELECT.
  ''' </summary>
  Dim asNamesList(,) As Object
  Dim asProperties(,) As Object
  Dim stContacts() As STRUCT_ROW_CONTACT
  Dim bAccepted As Boolean
  Dim sAction As esAction
  Dim sError As String
End Structure

Public Structure STRUCT_ROW_CONTACT
  Dim sFirstName As String
  Dim sMiddleName As String
  Dim sLastName As String
  Dim asProperties(,) As Object
  Dim bAccepted As Boolean
  Dim sAction As esAction
  Dim sError As String
End Structure

Public Structure ValidatePosition
  Dim sName As String
  Dim sValue As String
  Dim iPosition As Short
End Structure

Public Structure ColumnCollection
  Dim sColumnName As String
  Dim sColtype As String
  Dim sFormat As String
  Dim sFiter As String
  Dim sValue1 As String
  Dim sValue2 As String
  Dim iDeleted As Short
End Structure

'*******************************************
'

Public Function GetGUID() As String

  GetGUID = COMUtils.GetUniqueId()

End Function

' Function Name: GetFullName
'
' Parameters: sFirstName, sMidName, sLastName
' Returns: Returns the User's Full Name
Public Function GetFullName(ByVal sFirstName As String, ByVal sMidName As String, ByVal sLastName As String) As String
  On Error GoTo ErrHandler

  Const ksSQL As String = "SELECT dbo.F_GetFullName(?,?,?) As FullName"

  Dim oRecordset As ADODB.Recordset
  Dim sbDBType As String
  Dim udtParamList As Object


  ' Preset so an empty string comes back both when no row is found and when the handler runs,
  ' since the handler does not re-raise.
  GetFullName = String.Empty

  sbDBType = COMUtils.GetDatabaseType(msUtility_ConnectionString)

  ' Each parameter is an array of name, ADO type, direction, size and value, bound in order to the
  ' three ? placeholders.
  udtParamList = New Object(2) {}
   udtParamList(0) = New Object() {"FirstName", ADODB.DataTypeEnum.adVarWChar, ADODB.ParameterDirectionEnum.adParamInput, 50, sFirstName}
   udtParamList(1) = New Object() {"MidName", ADODB.DataTypeEnum.adVarWChar, ADODB.ParameterDirectionEnum.adParamInput, 50, sMidName}
   udtParamList(2) = New Object() {"LastName", ADODB.DataTypeEnum.adVarWChar, ADODB.ParameterDirectionEnum.adParamInput, 50, sLastName}

   oRecordset = COMUtils.MainExecute(msUtility_ConnectionString, msUtility_ConnectionString, True, ksSQL, _
                                                   udtParamList)

  If (Not oRecordset.EOF) Then
   GetFullName = oRecordset.Fields.Item("FullName").Value.ToString()
  End If

  oRecordset.Close()

  oRecordset = Nothing

  Exit Function

' Error handling:
ErrHandler:
  If (Not oRecordset Is Nothing) Then

    If (oRecordset.State = ADODB.ObjectStateEnum.adStateOpen) Then
      oRecordset.Close()
    End If

    oRecordset = Nothing

  End If
End Function

'-------------------------------------
' this function returns a value from the DB and deletes the record.
Public Function GetAttachmentValue(ByVal sAttachmentId As String) As Object

  Dim oRS As ADODB.Recordset
  Dim strSQL As String
  Dim avPrms(0) As Object
  Dim enc As Encoding

  ' UnicodeEncoding decodes the stored bytes as UTF-16 little-endian.
  enc = New UnicodeEncoding
  On Error GoTo ErrHandler:

  strSQL = "Select Attachment FROM  KMAttachment WHere AttachmentId=?"
  avPrms(0) = New Object() {"p1", ADODB.DataTypeEnum.adGUID, ADODB.ParameterDirectionEnum.adParamInput, Nothing, sAttachmentId}

  oRS = COMUtils.MainExecute(msUtility_ConnectionString, msUtility_ConnectionString, True, strSQL, avPrms)
  If (Not oRS.EOF) Then
    GetAttachmentValue = (enc.GetString(CType(oRS.Fields("Attachment").Value, Byte())))
  Else
    GetAttachmentValue = ""

  End If
  oRS.Close()
  oRS = Nothing

  ' Reusing avPrms deletes exactly the row just read, and the delete runs even when no row was
  ' found. An earlier failure exits before this point, leaving the row in place.
  strSQL = "Delete KMAttachment WHere AttachmentId=?"
  COMUtils.MainExecute(msUtility_ConnectionString, msUtility_ConnectionString, True, strSQL, avPrms)
  Exit Function

ErrHandler:
  If oRS Is Nothing Then
  Else
    If oRS.State = ADODB.ObjectStateEnum.adStateOpen Then
      oRS.Close()
    End If
    oRS = Nothing
  End If

  Exit Function
End Function

Public Sub GetAttachment(ByVal sAttachmentId As String, ByRef sFilePath As Object)
  Dim oRS As ADODB.Recordset
  Dim strSQL As String
  Dim avPrms(0) As Object

  On Error GoTo ErrHandler:

  strSQL = "Select Attachment FROM  KMAttachment WHere AttachmentId=?"
  avPrms(0) = New Object() {"p1", ADODB.DataTypeEnum.adGUID, ADODB.ParameterDirectionEnum.adParamInput, Nothing, sAttachmentId}

  oRS = COMUtils.MainExecute(msUtility_ConnectionString, msUtility_ConnectionString, True, strSQL, avPrms)
  ' With no row, no file is created, yet the row delete below still runs.
  If (Not oRS.EOF) Then
    CreateFile(oRS.Fields("Attachment"), sFilePath)
  End If
  oRS.Close()
  oRS = Nothing

  ' CreateFile raises on failure, so the row is deleted only after the file was written.
  strSQL = "Delete KMAttachment WHere AttachmentId=?"
  COMUtils.MainExecute(msUtility_ConnectionString, msUtility_ConnectionString, True, strSQL, avPrms)
  Exit Sub

ErrHandler:
  If oRS Is Nothing Then
  Else
    If oRS.State = ADODB.ObjectStateEnum.adStateOpen Then
      oRS.Close()
    End If
    oRS = Nothing
  End If
End Sub

Private Sub CreateFile(ByRef fldAttach As Field, ByVal sFilePath As Object)

  Dim iFileNum As Short
  Dim iChunks, iEvenChunk, iLastChunk As Integer

  Dim abBuffer() As Byte
  Dim i As Integer

  On Error GoTo ErrHandler:

  iFileNum = CShort(FreeFile())
  FileOpen(iFileNum, CStr(sFilePath), OpenMode.Binary, OpenAccess.Write)

  ' Example: ActualSize 5000 gives two 2048-byte chunks and a 904-byte remainder. GetChunk reads
  ' sequentially, so writing the remainder first still keeps file order: 904, then 2048, then 2048
  ' bytes.
  iChunks = fldAttach.ActualSize
  iEvenChunk = iChunks \ 2048
  iLastChunk = iChunks Mod 2048

  If iLastChunk > 0 Then
    ReDim abBuffer(iLastChunk)
    abBuffer = CType(fldAttach.GetChunk(iLastChunk), Byte())
    FilePut(iFileNum, abBuffer)
  End If

  ReDim abBuffer(2048)

  For i = 1 To iEvenChunk
    abBuffer = CType(fldAttach.GetChunk(2048), Byte())
    FilePut(iFileNum, abBuffer)
  Next i

  FileClose(iFileNum)
  Exit Sub

ErrHandler:
  ' Err is copied before FileClose so that the original number, source and description are what
  ' GetAttachment receives.
  Dim lErrNum As Integer = Err.Number
  Dim sErrSource As String = Err.Source
  Dim sErrDesc As String = Err.Description
  If iFileNum > 0 Then FileClose(iFileNum)
  Err.Raise(lErrNum, sErrSource, sErrDesc)

End Sub

End Module
End Namespace
