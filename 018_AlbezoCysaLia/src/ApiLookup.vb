Imports Albezo.Base.BusinessBase
Imports Albezo.Base.UIBase
Imports System.EnterpriseServices
Imports Albezo.CommonServices.CommonException
Imports Albezo.CommonServices.DataAccess
Imports Albezo.CommonServices.Shared.NameValueLists
Imports Csla.Data
Imports Albezo.Controls
Imports Albezo.BusinessServices
Imports Albezo.CommonServices.Enumerations
Imports System.Text
Imports System.Xml
Imports System.Runtime.InteropServices

''' <summary>
''' Exposes the class to COM clients through an automatically generated dual interface. The class id
''' is taken from ClassId, so registered clients keep finding the class only while that constant
''' stays the same.
''' </summary>
<ClassInterface(ClassInterfaceType.AutoDual), Guid(ApiLookup.ClassId)>
Public Class ApiLookup
    Inherits APIBase
#Region "Variable Declarations"
    ''' <summary>
    ''' COM class identifier read by the Guid attribute on the class. Changing it gives the class a
    ''' new COM identity, and clients registered against the current value would no longer find it.
    ''' </summary>
    Friend Const ClassId As String = "386321B3-5CED-11D4-B398-0050DAD5C437"
    ''' <summary>
    ''' Companion COM identifier kept beside ClassId. It is Friend, so only this assembly can read
    ''' it.
    ''' </summary>
    Friend Const InterfaceId As String = "43D02663-97C0-4FDC-9F3A-31889A501B84"
    ''' <summary>
    ''' Guards the Dispose path. Once it is set, further Dispose calls do nothing, so the base class
    ''' and mCPEx are released at most once.
    ''' </summary>
    Private disposed As Boolean
#End Region
#Region "Initial and Disposal"
    ''' <summary>
    ''' Runs the base initialisation first and then creates mCPEx. Every method below clones mCPEx
    ''' or writes to it, so this has to finish before any other call; the constructor makes sure it
    ''' does.
    ''' </summary>
    Private Sub initial()
        MyBase.initial()
        mCPEx = New ApiException
        ' Records this frame as the source of the object-level logger. Each method later sets its
        ' own frame on the clone it takes.
        mCPEx.SetSource(New System.Diagnostics.StackFrame)
    End Sub
    ''' <summary>
    ''' Dispose pattern. Resources are released only when disposing is True, that is, on the public
    ''' Dispose path. The flag is set in both cases, so the object ends up marked as disposed either
    ''' way.
    ''' </summary>
    Private Overloads Sub Dispose(ByVal disposing As Boolean)
        If Not disposed Then
            If disposing Then
                ' The base object is released before mCPEx. Errors copied into mCPEx earlier stay
                ' reachable until this point.
                MyBase.Dispose()
                mCPEx.Dispose()
            End If
            ' Set even when disposing is False, so a second call never repeats the release.
            disposed = True
        End If
    End Sub
#End Region
#Region "Validation Functions"
    ''' <summary>
    ''' Blocks statements that contain data-changing keywords. It returns True only for non-empty
    ''' text that contains none of the seven keywords. Len of Nothing is 0, so a null statement
    ''' returns False. Each keyword is matched case-sensitively, in lowercase and followed by one
    ''' space. For example, "select Name from X" returns True, while "x drop y" returns False.
    ''' </summary>
    Private Function validateSQL(ByVal sSQL As String) As Boolean
        If Len(sSQL) > 0 _
        AndAlso (sSQL.IndexOf("delete ") = -1 _
        And sSQL.IndexOf("update ") = -1 _
        And sSQL.IndexOf("insert ") = -1 _
        And sSQL.IndexOf("truncate ") = -1 _
        And sSQL.IndexOf("create ") = -1 _
        And sSQL.IndexOf("alter ") = -1 _
        And sSQL.IndexOf("drop ") = -1) Then
            Return True
        Else
            Return False
        End If
    End Function
    ''' <summary>
    ''' Whitelist of the entities that carry user-defined fields. Exactly the ten listed entities
    ''' return True. Every other value, including CPEntity.Empty and CPEntity.Resource, returns
    ''' False. All UDF methods below call this first.
    ''' </summary>
    Private Function validateUDFEntity(ByVal entity As CPEntity) As Boolean
        Select Case entity
            Case CPEntity.Employee, CPEntity.Customer, CPEntity.Engagement, CPEntity.CustomerContact, CPEntity.ProjectBudget,
                CPEntity.Task, CPEntity.Expense, CPEntity.Project, CPEntity.TaskAssignment, CPEntity.TimeSheet
                Return True
            Case Else
                Return False
        End Select
    End Function
#End Region
#Region "Public Methods"
    ''' <summary>
    ''' Public parameterless constructor, which COM clients need in order to create the object. It
    ''' only calls initial.
    ''' </summary>
    Public Sub New()
        initial()
    End Sub
    ''' <summary>
    ''' Public Dispose for callers. It releases the base object and mCPEx, then tells the runtime
    ''' that no finalizer pass is needed.
    ''' </summary>
    Public Overloads Sub Dispose()
        Dispose(True)
        GC.SuppressFinalize(Me)
    End Sub
    ''' <summary>
    ''' Returns an Identity with Id, Name and, for most entities, AlternateName for one non-deleted
    ''' record. It reads the row through a DBAccess data reader. If validation fails or no row
    ''' matches, the returned Identity keeps its default field values and the error is copied into
    ''' mCPEx.
    ''' </summary>
    Public Function GetNameById(ByVal iEntity As CPEntity, ByVal sId As String) As Identity
        ' Each call works on a clone of mCPEx. Errors from this call are gathered separately and
        ' merged into mCPEx only when the Finally block finds one.
        Dim clog As ApiException = mCPEx.Clone
        clog.SetSource(New System.Diagnostics.StackFrame)
        Dim sSQL As String
        ' This DBAccess is built with the provider name "SqlClient" written in. The shared
        ' executeDataSet helper takes the provider from mCPCon.ServerSettings instead.
        Dim dbA As DBAccess = New DBAccess(mCPCon.ConnectionString, "SqlClient")
        Dim al As New ArrayList
        ' Created before the Try, so a default Identity is returned on every failure path instead
        ' of Nothing.
        Dim objResult As New Identity
        Try

            ' The enum is logged as its byte value. For example, the log shows the number of the
            ' entity, not its name.
            clog.SetLogs(Albezo.Base.UIBase.CPLogLevelType.Method, CByte(iEntity), "[iEntity]")
            clog.SetLogs(Albezo.Base.UIBase.CPLogLevelType.Method, sId, "[sId]")

            ' Exit Try skips straight to the Finally block, which still releases dbA and merges
            ' the error into mCPEx.
            If iEntity = CPEntity.Empty Then
                clog.SetError(CPError.API_INVALID_ENTITY, "[iEntity]")
                Exit Try
            End If

            If Not IsValidId(sId) Then
                clog.SetError(CPError.API_INVALID_ID, "[sId]")
                Exit Try
            End If

            If validateConnection() Then

                ' Two names are derived from the entity: the detail table to read from and the
                ' prefix of its id column. If EntityName returns "X" for the prefix, the filter
                ' column becomes "XId".
                Dim sEntityName As String = EntityName(iEntity, APIBase.EntityStringType.ItemDetailTable)
                Dim sIdName As String = EntityName(iEntity)

                ' Both names must be non-empty. An entity without a table mapping is reported as
                ' invalid rather than producing SQL with no table.
                If sEntityName.Length = 0 Or sIdName.Length = 0 Then
                    clog.SetError(CPError.API_INVALID_ENTITY, "[iEntity]")
                    Exit Try
                End If

                ' The select list decides how many fields come back. Resource reads only Name.
                ' Engagement, Customer, CustomerContact and Project also read AlternateName.
                ' Employee reads from its own table but filters on ResourceId rather than on a
                ' column built from the prefix.
                Select Case iEntity
                    Case CPEntity.Resource
                        ' WITH (NOLOCK) reads without taking shared locks, so rows from
                        ' transactions that have not committed can be seen. The same hint is used
                        ' throughout this class.
                        sSQL = "SELECT Name FROM dbo." + sEntityName + " WITH (NOLOCK) WHERE Deleted=0 AND " + sIdName + "Id =?"

                    Case CPEntity.Engagement, CPEntity.Customer, CPEntity.CustomerContact, CPEntity.Project
                        sSQL = "SELECT Name, AlternateName FROM dbo." + sEntityName + " WITH (NOLOCK) WHERE Deleted=0 AND " + sIdName + "Id =?"

                    Case CPEntity.Employee
                        sSQL = "SELECT Name, AlternateName FROM dbo." + sEntityName + " WITH (NOLOCK) WHERE Deleted=0 AND ResourceId =?"
                    ' Any other entity leaves the SQL empty. The length test below then skips the
                    ' query, and the Identity stays at its defaults.
                    Case Else
                        sSQL = String.Empty
                        clog.SetError(CPError.API_INVALID_ENTITY, "[iEntity]")
                End Select

                ' The SQL is logged before it is checked, so the statement shows up in the
                ' data-level log even when the check fails.
                clog.SetLogs(Albezo.Base.UIBase.CPLogLevelType.Data, sSQL, "SQL statement: ")
                If sSQL.Length > 0 Then
                    ' All three templates are SELECT statements built from entity names, so this
                    ' check is a guard on the composed text rather than on user input.
                    If Not validateSQL(sSQL) Then
                        clog.SetError(CPError.API_INVALID_SQL, "Invalid SQL statement.")
                    End If

                    ' The parameter name follows the same branch as the SQL: @ResourceId for
                    ' Employee, and @<prefix>Id otherwise. Each statement has a single ? marker,
                    ' so exactly one parameter is added.
                    If iEntity = CPEntity.Employee Then
                        al.Add(New CPDBParameter("@ResourceId", DbType.Guid, String2Guid(sId)))
                    Else
                        al.Add(New CPDBParameter("@" + sIdName + "Id", DbType.Guid, String2Guid(sId)))
                    End If


                    ' The Using block disposes the reader even if Read or the field access throws.
                    ' The explicit Dispose below is a second, earlier release on the normal path.
                    Using dre As IDataReader = dbA.ExecuteReader(sSQL, al)

                        If Not dre Is Nothing Then
                            ' Only the first row is used. Duplicate ids in the table would not
                            ' raise an error.
                            If dre.Read Then
                                objResult.Id = sId
                                ' DBNull2Empty turns a database null into an empty value before
                                ' CStr, so a null Name becomes "" rather than raising an error.
                                objResult.Name = CStr(DBNull2Empty(dre(0), DbType.String))
                                ' FieldCount is 2 only for the templates that select
                                ' AlternateName. For Resource the AlternateName property is left
                                ' unset.
                                If dre.FieldCount = 2 Then
                                    objResult.AlternateName = CStr(DBNull2Empty(dre(1), DbType.String))
                                End If
                                clog.SetLogs(Albezo.Base.UIBase.CPLogLevelType.Data, "Record is returned.")
                            Else
                                ' No matching row is reported as an invalid id. The Identity is
                                ' returned with no Id set.
                                clog.SetError(CPError.API_INVALID_ID, String.Empty)
                            End If
                            dre.Dispose()
                        End If

                    End Using

                End If

            End If
        Catch ex As Exception
            ' Exceptions are not rethrown. They become errors on the clone, and the caller gets
            ' the default or partly filled Identity.
            clog.CopyError(ex)
        Finally
            ' The reader's database objects are released whether the query succeeded, failed
            ' validation or threw.
            If Not dbA Is Nothing Then
                dbA.ReleaseObjects()
            End If
            dbA = Nothing
            al = Nothing

            ' Logs are written and errors are merged only on failure, so successful calls leave
            ' mCPEx untouched.
            If clog.HasError Then
                mCPEx.CopyError(clog)
                clog.WriteLogs(False)
            End If

            clog.Dispose()

        End Try

        Return objResult
    End Function
    ''' <summary>
    ''' Builds and runs a SELECT of one to three caller-named columns from a caller-named dbo table,
    ''' with an optional WHERE clause. It returns the DataSet, or Nothing when required input is
    ''' missing or the connection check fails.
    ''' </summary>
    Public Function GetLookupFields(ByVal sTableName As String, ByVal sRetColumn1 As String, Optional ByVal sRetColumn2 As String = "", _
                                    Optional ByVal sRetColumn3 As String = "", Optional ByVal sFilter As String = "") As DataSet
        Dim clog As ApiException = mCPEx.Clone
        clog.SetSource(New System.Diagnostics.StackFrame)

        Dim dbA As DBAccess = New DBAccess(mCPCon.ConnectionString, "SqlClient")
        Dim ds As DataSet = Nothing

        Try

            clog.SetLogs(Albezo.Base.UIBase.CPLogLevelType.Method, sTableName, "sTableName:")
            clog.SetLogs(Albezo.Base.UIBase.CPLogLevelType.Method, sRetColumn1, "sRetColumn1:")
            clog.SetLogs(Albezo.Base.UIBase.CPLogLevelType.Method, sRetColumn2, "sRetColumn2:")
            clog.SetLogs(Albezo.Base.UIBase.CPLogLevelType.Method, sRetColumn3, "sRetColumn3:")
            clog.SetLogs(Albezo.Base.UIBase.CPLogLevelType.Method, sFilter, "sFilter:")

            ' A Return inside the Try still runs the Finally block, so the -7 error is merged into
            ' mCPEx before Nothing goes back to the caller.
            If IsNothing(sTableName) OrElse Len(sTableName) = 0 Then
                clog.SetError(-7, "sTableName", False, "")
                Return ds
            End If
            If IsNothing(sRetColumn1) OrElse Len(sRetColumn1) = 0 Then
                clog.SetError(-7, "sRetColumn1", False, "")
                Return ds
            End If

            ' Optional columns are turned into comma-prefixed fragments. For example, sRetColumn1
            ' "Code", sRetColumn2 "Description", no third column and sFilter "Deleted=0" on table
            ' "Country" give "SELECT Code,Description FROM dbo.Country WITH (NOLOCK)  WHERE
            ' Deleted=0".
            If validateConnection() Then
                Dim sColumn2 As String
                If IsNothing(sRetColumn2) OrElse Len(sRetColumn2) = 0 Then
                    sColumn2 = String.Empty
                Else
                    sColumn2 = "," + sRetColumn2
                End If

                Dim sColumn3 As String
                If IsNothing(sRetColumn3) OrElse Len(sRetColumn3) = 0 Then
                    sColumn3 = String.Empty
                Else
                    sColumn3 = "," + sRetColumn3
                End If

                Dim sExtentedFilter As String
                If IsNothing(sFilter) OrElse Len(sFilter) = 0 Then
                    sExtentedFilter = String.Empty
                Else
                    sExtentedFilter = " WHERE " + sFilter
                End If
                ' The table, column and filter text is inserted exactly as given. Callers must
                ' pass valid SQL identifiers and a valid predicate, because nothing here quotes or
                ' checks them apart from validateSQL.
                Dim sSQL As String = "SELECT " + sRetColumn1 + sColumn2 + sColumn3 + " FROM dbo." + sTableName + " WITH (NOLOCK) " + sExtentedFilter

                clog.SetLogs(Albezo.Base.UIBase.CPLogLevelType.Data, sSQL, "SQL statement:")

                ' The keyword check runs on the whole composed statement, so a filter that
                ' contains a data-changing keyword in lowercase followed by a space is flagged.
                If Not validateSQL(sSQL) Then
                    clog.SetError(-9, "Invalid SQL statement.", True, "")
                End If

                ' This runs through the local DBAccess rather than the executeDataSet helper.
                ' Database errors therefore reach this method's Catch and are merged into mCPEx.
                ds = dbA.ExecuteDataSet(sSQL, Nothing, CommandType.Text, MissingSchemaAction.Add, 0)
            End If

        Catch ex As Exception
            clog.CopyError(ex, False)
        Finally
            ' On failure the error is merged into mCPEx and logged. dbA is released afterwards on
            ' every path.
            If clog.HasError Then
                mCPEx.CopyError(clog, False)
                clog.WriteLogs(False)
            End If
            clog.Dispose()
            If Not dbA Is Nothing Then
                dbA.ReleaseObjects()
            End If
        End Try
        Return ds

    End Function
    ''' <summary>
    ''' With no argument, returns every non-deleted global workgroup ordered by name. With a
    ''' workgroup id, returns the global workgroup that the workgroup belongs to, joined on
    ''' GlobalWorkgroupId with both rows non-deleted.
    ''' </summary>
    Public Function GetGlobalWorkgroupIds(Optional ByVal WorkgroupId As String = "") As DataSet
        Dim clog As ApiException = mCPEx.Clone
        clog.SetSource(New System.Diagnostics.StackFrame)

        ' Starts as an empty DataSet, but executeDataSet replaces it and can return Nothing. An
        ' empty DataSet is returned only when the connection check fails.
        Dim ds As New DataSet
        Try
            clog.SetLogs(Albezo.Base.UIBase.CPLogLevelType.Method, WorkgroupId, "WorkgroupId:")
            ' The id is checked only when one is supplied, so an empty string takes the list-all
            ' path without an error.
            If Len(WorkgroupId) > 0 Then
                If Not IsValidId(WorkgroupId, False) Then
                    clog.SetError(-7, "[WorkgroupId]", True, "")
                End If
            End If

            If validateConnection() Then
                Dim sSQL As String
                If Len(WorkgroupId) = 0 Then
                    sSQL = "SELECT GlobalWorkgroupId, Name FROM GlobalWorkgroup WITH (NOLOCK) WHERE Deleted = 0 ORDER BY Name"
                    ds = executeDataSet(sSQL, Nothing)
                Else
                    Dim al As New ArrayList
                    sSQL = "SELECT g.GlobalWorkgroupId,g.Name FROM GlobalWorkgroup g WITH (NOLOCK) INNER JOIN Workgroup w WITH (NOLOCK)" +
                    "ON w.GlobalWorkgroupId=g.GlobalWorkgroupId AND w.Deleted=0 AND g.Deleted=0 WHERE w.workgroupId =?"
                    ' String2Guid converts the validated text into the Guid that fills the single
                    ' ? marker.
                    al.Add(New CPDBParameter("@WorkgroupId", DbType.Guid, String2Guid(WorkgroupId, False)))
                    ds = executeDataSet(sSQL, al)
                    al = Nothing
                End If

            End If
        Catch ex As Exception
            clog.CopyError(ex, True)
        Finally
            ' Errors are merged into mCPEx and logged only when the clone holds one.
            If clog.HasError Then
                mCPEx.CopyError(clog, False)
                clog.WriteLogs(False)
            End If
            clog.Dispose()
        End Try
        Return ds
    End Function
    ''' <summary>
    ''' Returns the Code of a non-deleted row whose Description equals myDescription in the named
    ''' table. It returns "" when the connection check fails, when the description is blank or only
    ''' spaces, or when no row matches.
    ''' </summary>
    Public Function GetCodeByDescription(ByVal myDescription As String, ByVal myTableName As String) As String
        Dim ds As New DataSet
        Dim clog As ApiException = mCPEx.Clone
        clog.SetSource(New System.Diagnostics.StackFrame)
        Dim sSQL As String = String.Empty
        Dim al As ArrayList

        Dim sCode As String = ""
        Try
            If validateConnection() = False Then
                Exit Try
            End If
            ' Trim means a description made only of spaces is treated as blank, and no query is
            ' run.
            If Len(Trim(myDescription)) = 0 Then
                Exit Try
            End If
            al = New ArrayList
            al.Add(New CPDBParameter("@Description", DbType.String, myDescription))
            ' Builds a bracket-quoted table name. Each "]" is doubled, and each "." becomes a
            ' bracket boundary. For example, "dbo.Country" becomes "[dbo].[Country]", and "a]b"
            ' becomes "[a]]b]".
            sSQL = "SELECT Code FROM [" + myTableName.Replace("]", "]]").Replace(".", "].[") + "] WITH (NOLOCK) WHERE Description =? AND deleted = 0"
            ds = executeDataSet(sSQL, al)
            ' Only the first matching row is read, so duplicate descriptions quietly return
            ' whichever row comes first.
            If ds.Tables(0).Rows.Count <> 0 Then
                sCode = ds.Tables(0).Rows(0)("Code").ToString

            Else
                sCode = String.Empty
            End If
            ' The result is logged at result level, including an empty result.
            clog.SetLogs(Albezo.Base.UIBase.CPLogLevelType.Result, sCode, "")
        Catch ex As Exception
            clog.CopyError(ex, True)
        Finally
            If ds IsNot Nothing Then
                ds = Nothing
            End If
            ' Logs are written on every call here, not only on error. Errors are not merged into
            ' mCPEx.
            clog.WriteLogs(False)
        End Try

        Return sCode
    End Function

    ''' <summary>
    ''' Returns CodeDetail and Description rows for one code type, ordered by description. A blank
    ''' or space-only type returns Nothing without querying.
    ''' </summary>
    Public Function GetCodeDetail(ByVal myCodeType As String) As DataSet
        ' Initialize variables
        Dim clog As ApiException = mCPEx.Clone
        clog.SetSource(New System.Diagnostics.StackFrame)

        'Declare the ds to be returned
        Dim ds As DataSet = Nothing

        Try
            If Len(Trim(myCodeType)) = 0 Then
                Exit Try
            End If
            Dim al As New ArrayList
            al.Add(New CPDBParameter("@CodeType", DbType.String, myCodeType))
            ' The only ? marker is bound to @CodeType. Deleted rows are filtered out.
            ds = executeDataSet("SELECT CodeDetail, Description FROM CodeDetail WITH (NOLOCK) WHERE COdeType = ? AND Deleted = 0 ORDER BY Description", al)
        Catch ex As Exception
            clog.CopyError(ex, True)
        Finally
            clog.WriteLogs(False)
        End Try

        'Return the ds
        Return ds
    End Function

    ''' <summary>
    ''' Runs the FindLookupCode stored procedure for a table name in the context of a global
    ''' workgroup and a workgroup. All three inputs must be valid, otherwise error -7 is recorded
    ''' and Nothing is returned.
    ''' </summary>
    Public Function GetLookUpCodes(ByVal sTableName As String, ByVal sResourceGWkgpId As String, ByVal sResourceWkgpId As String) As DataSet
        ' Initialize variables
        Dim clog As ApiException = mCPEx.Clone
        clog.SetSource(New System.Diagnostics.StackFrame)

        'Declare the ds to be returned
        Dim ds As DataSet = Nothing

        Try
            ' And, unlike AndAlso, evaluates all three checks even after one fails. All of them
            ' must pass before the query runs.
            If Len(sTableName) > 0 And IsValidId(sResourceGWkgpId, False) And IsValidId(sResourceWkgpId, False) Then
                Dim al As New ArrayList
                al.Add(New CPDBParameter("@TableName", DbType.String, sTableName))
                al.Add(New CPDBParameter("@GlobalWorkgroupId", DbType.Guid, String2Guid(sResourceGWkgpId, False)))
                al.Add(New CPDBParameter("@WorkgroupId", DbType.Guid, String2Guid(sResourceWkgpId, False)))
                ' Called as a stored procedure, so the parameters are matched by their names.
                ds = executeDataSet("FindLookupCode", al, CommandType.StoredProcedure)
            Else
                clog.SetError(-7, "", True, "")
            End If
        Catch ex As Exception
            clog.CopyError(ex, True)
        Finally
            clog.WriteLogs(False)
        End Try

        'Return the ds
        Return ds
    End Function

    ''' <summary>
    ''' Returns Code and Description of non-deleted countries whose Language is 'E', ordered by
    ''' description. No input is required.
    ''' </summary>
    Public Function GetCountryCode() As DataSet
        ' Initialize variables
        Dim clog As ApiException = mCPEx.Clone
        clog.SetSource(New System.Diagnostics.StackFrame)

        'Declare the ds to be returned
        Dim ds As DataSet = Nothing
        Try
            ds = executeDataSet("SELECT Code, Description FROM Country WITH (NOLOCK) WHERE Deleted = 0 and Language = 'E' ORDER BY description", Nothing)
        Catch ex As Exception
            clog.CopyError(ex, True)
        Finally
            clog.WriteLogs(False)
        End Try

        'Return the ds
        Return ds
    End Function

    ''' <summary>
    ''' Returns the ProvinceId and name of non-deleted provinces for one country code, ordered by
    ''' name. An empty code records error -7.
    ''' </summary>
    Public Function GetProvincesByCountry(ByVal sCountryCode As String) As DataSet
        'Initial variables
        Dim clog As ApiException = mCPEx.Clone
        clog.SetSource(New System.Diagnostics.StackFrame)

        'Declare the DS
        Dim ds As DataSet = Nothing

        Try
            If Len(sCountryCode) = 0 Then
                clog.SetError(-7, "[sCountryCode]", True, "")
            End If

            'define the parameterized arraylist
            Dim al As New ArrayList
            ' The single ? marker takes this parameter. The parameter name as written does not
            ' appear in the statement.
            al.Add(New CPDBParameter("@CountyrCode", DbType.String, sCountryCode))

            'Invoke the ExecuteDataSet Method 
            ds = executeDataSet("SELECT ProvinceId, name FROM Province WITH (NOLOCK) WHERE Deleted = 0 and CountryCode = ? ORDER BY name", al)
        Catch ex As Exception
            clog.CopyError(ex, True)
        Finally
            clog.WriteLogs(False)
        End Try

        'Return the ds
        Return ds
    End Function

    ''' <summary>
    ''' Returns Code, Name and Description of every row in TimeZone. There is no Deleted filter, so
    ''' every row is included.
    ''' </summary>
    Public Function GetTimeZones() As DataSet
        'Initial variables
        Dim clog As ApiException = mCPEx.Clone
        clog.SetSource(New System.Diagnostics.StackFrame)

        'Declare the DS
        Dim ds As DataSet = Nothing
        Try
            'Invoke the ExecuteDataSet Method 
            ds = executeDataSet("SELECT Code, Name, Description FROM TimeZone WITH (NOLOCK) ORDER BY Code", Nothing)
        Catch ex As Exception
            clog.CopyError(ex, True)
        Finally
            clog.WriteLogs(False)
        End Try

        'Return the ds
        Return ds
    End Function

    ''' <summary> Gets the list of currencies.</summary>
    ''' <returns>Dataset object holding teh codes.</returns>
    ''' <remarks></remarks>
    Public Function GetCurrency(Optional ByVal currencyDescription As String = "") As DataSet
        'Initial variables
        Dim clog As ApiException = mCPEx.Clone
        clog.SetSource(New System.Diagnostics.StackFrame)

        'Declare the DS
        Dim ds As DataSet = Nothing

        Try

            ' The join is on Code alone, so a currency with several CurrencyDescription rows
            ' appears once for each of them.
            If Len(currencyDescription) = 0 Then
                ds = executeDataSet("SELECT c.Code, def.Description from Currency c WITH (NOLOCK) " +
                             "INNER JOIN CurrencyDescription def WITH (NOLOCK) on c.Code = def.Code " +
                             "WHERE c.Deleted = 0 ORDER BY c.code", Nothing)
            Else
                Dim al As New ArrayList
                al.Add(New CPDBParameter("@Description", DbType.String, currencyDescription))
                ds = executeDataSet("SELECT c.Code, def.Description from Currency c WITH (NOLOCK) " +
                            "INNER JOIN CurrencyDescription def WITH (NOLOCK) on c.Code = def.Code " +
                            "WHERE c.Deleted = 0 AND def.Description = ? ORDER BY c.code", al)
            End If
        Catch ex As Exception
            clog.CopyError(ex, True)
        Finally
            clog.WriteLogs(False)
        End Try

        Return ds
    End Function

    ''' <summary> Gets the list of currencies based on the user's language.</summary>
    ''' <returns>Dataset object.</returns>
    ''' <remarks></remarks>
    Public Function GetCurrency(ByVal sResourceId As Guid) As DataSet
        'Initial variables
        Dim clog As ApiException = mCPEx.Clone
        clog.SetSource(New System.Diagnostics.StackFrame)
        Dim sSQL As New StringBuilder(500)
        Dim al As New ArrayList
        Dim ds As DataSet = Nothing

        Try
            clog.SetLogs(Albezo.Base.UIBase.CPLogLevelType.Method, sResourceId.ToString, "sResourceId:")

            '--- Enforce ID validations where possible
            If Not IsValidId(sResourceId.ToString, False) Then
                clog.SetError(-7, "The ResourceId is not valid.", True, "")
            End If

            '--- CP_ZA_API_aq_CurrencyByUserId
            sSQL.Append(" SELECT cd.Code, cd.Description ")
            sSQL.Append(" FROM   Currency c WITH (NOLOCK) INNER JOIN CurrencyDescription cd WITH (NOLOCK) ")
            sSQL.Append("           ON c.Code = cd.Code AND c.Deleted = CAST(0 AS BIT) ")
            ' Joining CurrencyDescription to Resources on Language picks the description rows in
            ' the resource's language. The Deleted filter on Currency sits in the join condition.
            sSQL.Append("        INNER JOIN Resources r WITH (NOLOCK) ON cd.Language = r.Language ")
            sSQL.Append(" WHERE  r.ResourceId = ? AND r.Deleted = CAST(0 AS BIT) ")
            sSQL.Append(" ORDER BY cd.Description ")

            ' The Guid is passed as it is, with no String2Guid conversion, because the parameter
            ' is already typed.
            al.Add(New CPDBParameter("@ResourceId", DbType.Guid, sResourceId))
            ds = executeDataSet(sSQL.ToString, al)


        Catch ex As Exception
            ' On an exception the result is forced to Nothing, so callers never get a partly built
            ' DataSet.
            ds = Nothing
            clog.CopyError(ex, True)
        Finally
            clog.WriteLogs(False)
            al = Nothing
        End Try

        Return ds
    End Function


    ''' <summary>
    ''' Returns Name and WorkLocationGroupId of every non-deleted work location group, ordered by
    ''' name.
    ''' </summary>
    Public Function GetWorkLocationGroups() As DataSet
        ' Initialize variables
        Dim clog As ApiException = mCPEx.Clone
        clog.SetSource(New System.Diagnostics.StackFrame)

        'Declare the ds to be returned
        Dim ds As DataSet = Nothing
        Try
            ds = executeDataSet("SELECT Name, WorkLocationGroupId FROM WorkLocationGroups WITH (NOLOCK) WHERE Deleted = 0 ORDER BY Name", Nothing)
        Catch ex As Exception
            clog.CopyError(ex, True)
        Finally
            clog.WriteLogs(False)
        End Try

        'Return the ds
        Return ds
    End Function

    ''' <summary>Gets the list of work location groups for project.</summary>
    ''' <returns>A dataset of work location groups.</returns>
    ''' <remarks></remarks>
    Friend Function GetWorkLocationGroups(ByVal sProjectId As String, Optional ByVal sSearchString As String = "") As DataSet
        ' Initialize variables
        Dim clog As ApiException = mCPEx.Clone
        clog.SetSource(New System.Diagnostics.StackFrame)
        ' A fixed marker entry is logged before the Try, so the log shows which list was requested
        ' even if later steps fail.
        clog.SetLogs(Albezo.Base.UIBase.CPLogLevelType.Data, "Get work location group list.", "[GetWorkLocationGroups]")
        Dim ds As DataSet = Nothing

        Try

            clog.SetLogs(Albezo.Base.UIBase.CPLogLevelType.Method, sProjectId, "sProjectId:")

            '--- Enforce ID validations where possible
            If Not IsValidId(sProjectId, False) Then
                clog.SetError(-7, "The ProjectId is not valid.", True, "")
            End If

            Dim al As New ArrayList

            With al
                .Add(New CPDBParameter("@ProjectId", DbType.Guid, String2Guid(sProjectId, False)))
                .Add(New CPDBParameter("@Type", DbType.String, "WLG"))
                .Add(New CPDBParameter("@CategoryId", DbType.Guid, DBNull.Value))
                ' The search string is upper-cased before it is sent. The default "" is sent when
                ' no search string is given.
                .Add(New CPDBParameter("@SearchString", DbType.String, sSearchString.ToUpper)) 'B85052
            End With

            ds = executeDataSet("API_GetWorkLocAndCode", al, CommandType.StoredProcedure)
        Catch ex As Exception
            ds = Nothing
            clog.CopyError(ex, True)
        Finally
            ' This Friend method copies the clone into mCPEx on every call, not only on error, and
            ' then writes the clone's log.
            mCPEx.CopyError(clog, False)
            clog.WriteLogs(False)
            ' Dropping the reference here stands in for the clog.Dispose call used by the public
            ' methods.
            clog = Nothing
        End Try

        'Return the ds
        Return ds
    End Function

    ''' <summary>
    ''' Returns work locations in one of three ways: by a valid group id, by a group name, or all of
    ''' them when neither is given. The id takes priority over the name.
    ''' </summary>
    Public Function GetWorkLocations(Optional ByVal sWorkLocationGroupId As String = "", Optional ByVal sWorklocationGroupName As String = "") As DataSet
        ' Initialize variables
        Dim clog As ApiException = mCPEx.Clone
        clog.SetSource(New System.Diagnostics.StackFrame)

        'Declare the ds to be returned
        Dim ds As DataSet = Nothing

        Try
            Dim al As New ArrayList
            ' A non-empty id that fails validation records -7 and skips the query entirely, even
            ' if a name was also given.
            If Len(sWorkLocationGroupId) > 0 AndAlso Not IsValidId(sWorkLocationGroupId, False) Then
                clog.SetError(-7, "[sWorkLocationGroupId]", True, "")
            Else
                If Len(sWorkLocationGroupId) > 0 AndAlso IsValidId(sWorkLocationGroupId, False) Then
                    al.Add(New CPDBParameter("@WorkLocationGroupId", DbType.Guid, String2Guid(sWorkLocationGroupId, False)))
                    ds = executeDataSet("SELECT WorkLocationGroupId, WorkLocationId, Name, Description FROM WorkLocations WITH (NOLOCK) WHERE Deleted = 0 AND WorkLocationGroupId=? ORDER BY Name", al)
                Else
                    If Len(sWorklocationGroupName) > 0 Then
                        al.Add(New CPDBParameter("@Name", DbType.String, sWorklocationGroupName))
                        ' The subquery takes TOP 1 group with that name. If several non-deleted
                        ' groups share the name, only one group's locations come back.
                        ds = executeDataSet("SELECT WorkLocationGroupId, WorkLocationId, Name, Description FROM WorkLocations WITH (NOLOCK) WHERE Deleted = 0 and WorkLocationGroupId = (select top 1 WorkLocationGroupId from WorkLocationGroups (NOLOCK) where Name = ? and Deleted = 0) ORDER BY Name", al)
                    Else
                        ' Neither input given: every non-deleted work location across all groups.
                        ds = executeDataSet("SELECT WorkLocationGroupId, WorkLocationId, Name, Description FROM WorkLocations WITH (NOLOCK) WHERE Deleted = 0 ORDER BY Name", Nothing)
                    End If
                End If
            End If

        Catch ex As Exception
            clog.CopyError(ex, True)
        Finally
            clog.WriteLogs(False)
        End Try

        'Return the ds
        Return ds
    End Function

    ''' <summary>Gets the list of work locations.</summary>
    ''' <returns>A dataset of work locations.</returns>
    ''' <remarks></remarks>
    Friend Function GetWorkLocations(ByVal sProjectId As Guid, ByVal sWorkLocationGroupId As Guid, Optional ByVal sSearchString As String = "") As DataSet
        ' Initialize variables
        Dim clog As ApiException = mCPEx.Clone
        clog.SetSource(New System.Diagnostics.StackFrame)
        clog.SetLogs(Albezo.Base.UIBase.CPLogLevelType.Data, "Get work location list.", "[GetWorkLocations]")
        Dim ds As DataSet

        Try
            ' Both Guids are logged as text before validation.
            clog.SetLogs(Albezo.Base.UIBase.CPLogLevelType.Method, sProjectId.ToString, "sProjectId:")
            clog.SetLogs(Albezo.Base.UIBase.CPLogLevelType.Method, sWorkLocationGroupId.ToString, "sWorkLocationGroupId:")

            '--- Enforce ID validations where possible
            If Not IsValidId(sProjectId.ToString, False) Then
                clog.SetError(-7, "The ProjectId is not valid.", True, "")
            End If
            If Not IsValidId(sWorkLocationGroupId.ToString, False) Then
                clog.SetError(-7, "The WorkLocationGroupId is not valid.", True, "")
            End If

            Dim al As New ArrayList

            With al
                .Add(New CPDBParameter("@ProjectId", DbType.Guid, sProjectId))
                .Add(New CPDBParameter("@Type", DbType.String, "WL"))
                .Add(New CPDBParameter("@CategoryId", DbType.Guid, sWorkLocationGroupId))
                .Add(New CPDBParameter("@SearchString", DbType.String, sSearchString.ToUpper))
            End With

            ' The same procedure as the other project-scoped lookups. Only the @Type and
            ' @CategoryId values distinguish this call.
            ds = executeDataSet("API_GetWorkLocAndCode", al, CommandType.StoredProcedure)

        Catch ex As Exception
            ds = Nothing
            clog.CopyError(ex, True)
        Finally
            mCPEx.CopyError(clog, False)
            clog.WriteLogs(False)
            clog = Nothing
        End Try

        'Return the ds
        Return ds
    End Function

    ''' <summary>
    ''' Returns WorkCodeCategoryId and Name of every non-deleted work code category, ordered by
    ''' name.
    ''' </summary>
    Public Function GetWorkCodeCategories() As DataSet
        ' Initialize variables
        Dim clog As ApiException = mCPEx.Clone
        clog.SetSource(New System.Diagnostics.StackFrame)

        'Declare the ds to be returned
        Dim ds As DataSet = Nothing
        Try
            ds = executeDataSet("SELECT WorkCodeCategoryId, Name FROM WorkCodeCategories WITH (NOLOCK) WHERE Deleted = 0 ORDER BY Name", Nothing)
        Catch ex As Exception
            clog.CopyError(ex, True)
        Finally
            clog.WriteLogs(False)
        End Try

        'Return the ds
        Return ds
    End Function

    ''' <summary>Gets the list of work code categories for project.</summary>
    ''' <returns>A dataset of work code categories.</returns>
    ''' <remarks></remarks>
    Friend Function GetWorkCodeCategories(ByVal sProjectId As String, Optional ByVal sSearchString As String = "") As DataSet
        ' Initialize variables
        Dim clog As ApiException = mCPEx.Clone
        clog.SetSource(New System.Diagnostics.StackFrame)
        clog.SetLogs(Albezo.Base.UIBase.CPLogLevelType.Data, "Get work code category list.", "[GetWorkCodeCategories]")
        Dim ds As DataSet = Nothing

        Try

            clog.SetLogs(Albezo.Base.UIBase.CPLogLevelType.Method, sProjectId, "sProjectId:")

            '--- Enforce ID validations where possible
            If Not IsValidId(sProjectId, False) Then
                clog.SetError(-7, "The ProjectId is not valid.", True, "")
            End If

            Dim al As New ArrayList

            With al
                .Add(New CPDBParameter("@ProjectId", DbType.Guid, String2Guid(sProjectId, False)))
                .Add(New CPDBParameter("@Type", DbType.String, "WCC"))
                .Add(New CPDBParameter("@CategoryId", DbType.Guid, DBNull.Value))
                .Add(New CPDBParameter("@SearchString", DbType.String, sSearchString.ToUpper))
            End With

            ds = executeDataSet("API_GetWorkLocAndCode", al, CommandType.StoredProcedure)
        Catch ex As Exception
            ds = Nothing
            clog.CopyError(ex, True)
        Finally
            mCPEx.CopyError(clog, False)
            clog.WriteLogs(False)
            clog = Nothing
        End Try

        'Return the ds
        Return ds
    End Function

    Friend Function GetWorkCodes(ByVal sProjectId As String, ByVal sWorkCodeCategoryId As String, Optional ByVal sSearchString As String = "") As DataSet
        ' Initialize variables
        Dim clog As ApiException = mCPEx.Clone
        clog.SetSource(New System.Diagnostics.StackFrame)
        clog.SetLogs(Albezo.Base.UIBase.CPLogLevelType.Data, "Get work code list.", "[GetWorkCodes]")
        Dim ds As DataSet

        Try

            clog.SetLogs(Albezo.Base.UIBase.CPLogLevelType.Method, sProjectId, "sProjectId:")
            clog.SetLogs(Albezo.Base.UIBase.CPLogLevelType.Method, sWorkCodeCategoryId, "sWorkCodeCategoryId:")

            '--- Enforce ID validations where possible
            If Not IsValidId(sProjectId, False) Then
                clog.SetError(-7, "The ProjectId is not valid.", True, "")
            End If
            ' Both ids are checked and both are logged, so one call can record two -7 errors.
            If Not IsValidId(sWorkCodeCategoryId, False) Then
                clog.SetError(-7, "The WorkCodeCategoryId is not valid.", True, "")
            End If

            Dim al As New ArrayList

            With al
                .Add(New CPDBParameter("@ProjectId", DbType.Guid, String2Guid(sProjectId, False)))
                .Add(New CPDBParameter("@Type", DbType.String, "WC"))
                .Add(New CPDBParameter("@CategoryId", DbType.Guid, String2Guid(sWorkCodeCategoryId, False)))
                .Add(New CPDBParameter("@SearchString", DbType.String, sSearchString.ToUpper))
            End With

            ds = executeDataSet("API_GetWorkLocAndCode", al, CommandType.StoredProcedure)

        Catch ex As Exception
            ds = Nothing
            clog.CopyError(ex, True)
        Finally
            mCPEx.CopyError(clog, False)
            clog.WriteLogs(False)
            clog = Nothing
        End Try

        'Return the ds
        Return ds
    End Function

    ''' <summary>
    ''' Without a category, returns every non-deleted work code. With one, returns only the codes
    ''' whose WorkCodeCategoryId matches.
    ''' </summary>
    Public Function GetWorkCodesByCategory(Optional ByVal sWorkCodeCategoryId As String = "") As DataSet
        ' Initialize variables
        Dim clog As ApiException = mCPEx.Clone
        clog.SetSource(New System.Diagnostics.StackFrame)

        'Declare the ds to be returned
        Dim ds As DataSet = Nothing

        Try
            If Len(sWorkCodeCategoryId) = 0 Then
                ds = executeDataSet("SELECT WorkCodeId, Name FROM WorkCodes WITH (NOLOCK) WHERE Deleted = 0 ORDER BY Name", Nothing)
            Else
                Dim al As New ArrayList
                ' The parameter name does not match the column, but it is the only parameter and
                ' fills the single ? marker. Unlike the other calls, String2Guid gets True as its
                ' second argument here.
                al.Add(New CPDBParameter("@WorkLocationGroupId", DbType.Guid, String2Guid(sWorkCodeCategoryId, True)))
                ds = executeDataSet("SELECT WorkCodeId, Name FROM WorkCodes WITH (NOLOCK) WHERE WorkCodeCategoryId=? AND Deleted = 0 ORDER BY Name", al)
            End If
        Catch ex As Exception
            clog.CopyError(ex, True)
        Finally
            clog.WriteLogs(False)
        End Try

        'Return the ds
        Return ds
    End Function

    ''' <summary>
    ''' Returns billing offices as a DataSet built from a CSLA name-value list rather than from SQL.
    ''' The list is copied into a generic List, filled into a DataSet by ObjectAdapter, and its
    ''' first two columns are renamed.
    ''' </summary>
    Public Function GetBillingOffices(Optional ByVal sBillingOfficeId As String = "") As DataSet

        ' Initialize variables
        Dim clog As ApiException = mCPEx.Clone
        clog.SetSource(New System.Diagnostics.StackFrame)

        'Declare the ds to be returned
        Dim ds As New DataSet
        Dim nvl As BillingOfficesNameValueList = Nothing
        Dim NameValueResults As List(Of Csla.NameValueListBase(Of Guid, String).NameValuePair)
        Dim oa As New ObjectAdapter
        Dim dsResult As DataSet = Nothing


        Try
            ' Both setup calls run before the list factory. Their results are not used to decide
            ' whether the fetch goes ahead.
            InitializeGlobalContext()
            validateConnection()

            ' An empty id and a valid id both use the same factory. An invalid id records -7 and
            ' leaves nvl as Nothing, so the method returns Nothing.
            If Len(sBillingOfficeId) = 0 Then
                nvl = BillingOfficesNameValueList.GetBillingOfficesById(Nothing)
            Else
                If IsValidId(sBillingOfficeId, False) Then
                    nvl = BillingOfficesNameValueList.GetBillingOfficesById(New Guid(sBillingOfficeId))
                Else
                    clog.SetError(-7, "[sBillingOfficeId]", True, "")
                End If
            End If

            If nvl IsNot Nothing Then
                ' The list items are copied into a List so that ObjectAdapter.Fill gets a plain
                ' collection of NameValuePair objects.
                NameValueResults = New List(Of Csla.NameValueListBase(Of Guid, String).NameValuePair)

                For Each ListItem As Csla.NameValueListBase(Of Guid, String).NameValuePair In nvl
                    NameValueResults.Add(ListItem)
                Next

                oa.Fill(ds, NameValueResults)

                ' The renaming assumes Fill put the pair's key in the first column and its value
                ' in the second.
                ds.Tables(0).Columns(0).ColumnName = "BillingOfficeId"
                ds.Tables(0).Columns(1).ColumnName = "Description"
                ' The result is assigned only after filling and renaming succeed. Every failure
                ' path returns Nothing, even though ds was created at the start.
                dsResult = ds
            End If

        Catch ex As Exception
            dsResult = Nothing
            clog.CopyError(ex, True)
        Finally
            clog.WriteLogs(False)
        End Try

        ' If everything was good, return the dataset.
        Return dsResult
    End Function

    ''' <summary>
    ''' Returns HelpDeskId and Description of every non-deleted help desk, ordered by description.
    ''' </summary>
    Public Function GetHelpDesks() As DataSet
        ' Initialize variables
        Dim clog As ApiException = mCPEx.Clone
        clog.SetSource(New System.Diagnostics.StackFrame)

        'Declare the ds to be returned
        Dim ds As DataSet = Nothing

        Try
            ds = executeDataSet("SELECT HelpDeskId, Description FROM HelpDesk WITH (NOLOCK) WHERE Deleted=0 ORDER BY Description", Nothing)
        Catch ex As Exception
            clog.CopyError(ex, True)
        Finally
            clog.WriteLogs(False)
        End Try

        'Return the ds
        Return ds
    End Function

    ''' <summary>
    ''' Returns CampaignId and Name of every non-deleted campaign, ordered by name.
    ''' </summary>
    Public Function GetCampaigns() As DataSet
        ' Initialize variables
        Dim clog As ApiException = mCPEx.Clone
        clog.SetSource(New System.Diagnostics.StackFrame)

        'Declare the ds to be returned
        Dim ds As DataSet = Nothing

        Try
            ds = executeDataSet("SELECT CampaignId, Name FROM Campaign WITH (NOLOCK) WHERE Deleted = 0 ORDER BY Name", Nothing)
        Catch ex As Exception
            clog.CopyError(ex, True)
        Finally
            clog.WriteLogs(False)
        End Try

        'Return the ds
        Return ds
    End Function

    ''' <summary>
    ''' Returns ContactId and Name of every non-deleted contact of one customer, ordered by name.
    ''' </summary>
    Public Function GetContactsByCustomerId(ByVal sCustomerId As String) As DataSet
        ' Initialize variables
        Dim clog As ApiException = mCPEx.Clone
        clog.SetSource(New System.Diagnostics.StackFrame)

        'Declare the ds to be returned
        Dim ds As DataSet = Nothing

        Try
            clog.SetLogs(Albezo.Base.UIBase.CPLogLevelType.Method, sCustomerId, "[sCustomerId]:")
            If Not IsValidId(sCustomerId, False) Then
                clog.SetError(-7, "[sCustomerId]", True, "")
            End If

            Dim al As New ArrayList
            ' The id is converted after validation. The single ? marker takes the Guid.
            al.Add(New CPDBParameter("@CustomerId", DbType.Guid, String2Guid(sCustomerId, False)))
            ds = executeDataSet("SELECT ContactId, Name FROM Contact WITH (NOLOCK) WHERE CustomerId = ? AND Deleted = 0 ORDER BY Name", al)

        Catch ex As Exception
            clog.CopyError(ex, True)
        Finally
            clog.WriteLogs(False)
        End Try

        'Return the ds
        Return ds
    End Function


    ''' <summary>
    ''' Returns contacts of every non-deleted customer with the given name. The contacts can be
    ''' narrowed by first name, last name or both. Name matches are exact.
    ''' </summary>
    Public Function GetContactsbyCustomerName(ByVal customerName As String, Optional ByVal contactFirstName As String = "",
                                          Optional ByVal contactLastName As String = "") As DataSet
        ' Initialize variables
        Dim clog As ApiException = mCPEx.Clone
        clog.SetSource(New System.Diagnostics.StackFrame)

        'Declare the ds to be returned
        Dim ds As DataSet = Nothing

        Try
            clog.SetLogs(Albezo.Base.UIBase.CPLogLevelType.Method, customerName, "[CustomerName]:")
            clog.SetLogs(Albezo.Base.UIBase.CPLogLevelType.Method, contactFirstName, "[contactFirstName]:")
            clog.SetLogs(Albezo.Base.UIBase.CPLogLevelType.Method, contactLastName, "[contactLastName]:")

            If Len(customerName) = 0 Then
                clog.SetError(-7, "[CustomerName]", True, "")
            End If

            ' The base statement has one ? marker for the customer name. Each optional filter adds
            ' its own marker at the end.
            Dim sSubQueryContact As String = "SELECT c.ContactId,c.Name From Contact c WITH (NOLOCK) Inner join Customer u WITH (NOLOCK) on c.CustomerId = u.CustomerId WHERE c.deleted = 0 AND u.Deleted=0 and u.Name = ?"

            Dim al As New ArrayList
            al.Add(New CPDBParameter("@CustomerName", DbType.String, customerName))

            ' The filter is chosen from whichever names are non-empty. For example, first "Ann"
            ' with an empty last name appends " AND c.FirstName = ?" and adds @ContactFName as the
            ' second parameter. Parameters are added in the same order as the markers they fill.
            If Len(contactFirstName) > 0 And Len(contactLastName) > 0 Then
                al.Add(New CPDBParameter("@ContactFName", DbType.String, contactFirstName))
                al.Add(New CPDBParameter("@ContactLName", DbType.String, contactLastName))
                sSubQueryContact = sSubQueryContact + " AND c.FirstName = ? AND c.LastName = ?"
            Else
                If Len(contactFirstName) > 0 Then
                    al.Add(New CPDBParameter("@ContactFName", DbType.String, contactFirstName))
                    sSubQueryContact = sSubQueryContact + " AND c.FirstName = ?"
                Else
                    If Len(contactLastName) > 0 Then
                        al.Add(New CPDBParameter("@ContactLName", DbType.String, contactLastName))
                        sSubQueryContact = sSubQueryContact + " AND c.LastName = ?"
                    End If
                End If
            End If

            ' There is no ORDER BY here, unlike most lists in this class, so row order is not
            ' fixed.
            ds = executeDataSet(sSubQueryContact, al)

        Catch ex As Exception
            clog.CopyError(ex, True)
        Finally
            clog.WriteLogs(False)
        End Try

        'Return the ds
        Return ds
    End Function

    ''' <summary>
    ''' Returns workgroups filtered by global workgroup id, by name, by both, or not at all. The
    ''' branch depends on which arguments are non-empty.
    ''' </summary>
    Public Function GetWorkgroups(Optional ByVal globalWorkgroupId As String = "", Optional ByVal workgroupName As String = "") As DataSet
        ' Initialize variables
        Dim clog As ApiException = mCPEx.Clone
        clog.SetSource(New System.Diagnostics.StackFrame)

        'Declare the ds to be returned
        Dim ds As DataSet = Nothing

        Try
            Dim al As New ArrayList

            '--- B90581 - Return all workgroups if globalWorkgroupId or workgroupName is not supplied.
            If Len(globalWorkgroupId) = 0 And Len(workgroupName) = 0 Then
                ds = executeDataSet("SELECT GlobalWorkgroupId, WorkgroupId, Name FROM Workgroup WITH (NOLOCK) WHERE Deleted=0 ORDER BY Name", Nothing)
            Else
                If Len(globalWorkgroupId) = 0 And Len(workgroupName) > 0 Then
                    al.Add(New CPDBParameter("@Name", DbType.String, workgroupName))
                    ds = executeDataSet("SELECT GlobalWorkgroupId, WorkgroupId, Name FROM Workgroup WITH (NOLOCK) WHERE Deleted=0 AND Name = ? ORDER BY Name", al)
                Else
                    ' Only the global workgroup id is given. It must pass validation; otherwise -7
                    ' is recorded and no query runs.
                    If Len(globalWorkgroupId) > 0 And Len(workgroupName) = 0 Then
                        If IsValidId(globalWorkgroupId, False) Then
                            al.Add(New CPDBParameter("@GlobalWorkgroupId", DbType.Guid, String2Guid(globalWorkgroupId, False)))
                            ds = executeDataSet("SELECT GlobalWorkgroupId, WorkgroupId, Name FROM Workgroup WITH (NOLOCK) WHERE Deleted=0 AND GlobalWorkgroupId = ? ORDER BY Name", al)
                        Else
                            clog.SetError(-7, "[globalWorkgroupId]", True, "")
                        End If
                    Else
                        ' Both are given. The id parameter is added before the name, in the same
                        ' order as the two ? markers.
                        If IsValidId(globalWorkgroupId, False) Then
                            al.Add(New CPDBParameter("@GlobalWorkgroupId", DbType.Guid, String2Guid(globalWorkgroupId, False)))
                            al.Add(New CPDBParameter("@Name", DbType.String, workgroupName))
                            ds = executeDataSet("SELECT GlobalWorkgroupId, WorkgroupId, Name FROM Workgroup WITH (NOLOCK) WHERE Deleted=0 AND GlobalWorkgroupId = ? AND Name = ? ORDER BY Name", al)
                        End If
                    End If
                End If
            End If


        Catch ex As Exception
            clog.CopyError(ex, True)
        Finally
            clog.WriteLogs(False)
        End Try

        'Return the ds
        Return ds
    End Function

    ''' <summary>
    ''' Without a name, returns every non-deleted global workgroup. With one, returns only those
    ''' whose name matches exactly.
    ''' </summary>
    Public Function GetGlobalWorkgroups(Optional ByVal globalWorkGroupName As String = "") As DataSet
        ' Initialize variables
        Dim clog As ApiException = mCPEx.Clone
        clog.SetSource(New System.Diagnostics.StackFrame)

        'Declare the ds to be returned
        Dim ds As DataSet = Nothing
        Try
            If Len(globalWorkGroupName) = 0 Then
                ds = executeDataSet("SELECT GlobalWorkgroupId, Name FROM GlobalWorkgroup WITH (NOLOCK) WHERE Deleted = 0 ORDER BY Name", Nothing)
            Else
                Dim al As New ArrayList
                al.Add(New CPDBParameter("@Name", DbType.String, globalWorkGroupName))
                ds = executeDataSet("SELECT GlobalWorkgroupId, Name FROM GlobalWorkgroup WITH (NOLOCK) WHERE Deleted = 0 AND Name = ? ORDER BY Name", al)
            End If
        Catch ex As Exception
            clog.CopyError(ex, True)
        Finally
            clog.WriteLogs(False)
        End Try

        'Return the ds
        Return ds
    End Function

    ''' <summary>
    ''' Without a role, returns every feature description. With a valid role id, returns only the
    ''' features linked to that role through RoleFeature. A non-empty invalid role records -7 and
    ''' returns Nothing.
    ''' </summary>
    Public Function GetFeatures(Optional ByVal roleId As String = "") As DataSet
        ' Initialize variables
        Dim ds As DataSet = Nothing
        Dim clog As ApiException = mCPEx.Clone
        clog.SetSource(New System.Diagnostics.StackFrame)

        Try
            If Len(roleId) = 0 Then
                ds = executeDataSet("Select FeatureCode, Name, Description From Featuredescription WITH (NOLOCK) ORDER BY FeatureCode", Nothing)
            ElseIf IsValidId(roleId, False) Then
                Dim al As New ArrayList
                al.Add(New CPDBParameter("@roleid", DbType.Guid, String2Guid(roleId, False)))
                ' The role filter sits in the join condition, so only features with a RoleFeature
                ' row for that role come back. Neither table is filtered on a Deleted column.
                ds = executeDataSet("Select f.FeatureCode, f.Name, f.Description From Featuredescription f WITH (NOLOCK) INNER JOIN RoleFeature rf WITH (NOLOCK) on f.featurecode=rf.featurecode and rf.roleid=? ORDER BY FeatureCode", al)
            Else
                clog.SetError(-7, "[roleId]", True, "")
            End If
        Catch ex As Exception
            clog.CopyError(ex, True)
        Finally
            clog.WriteLogs(False)
        End Try
        'Return the ds
        Return ds
    End Function

    ''' <summary>Gets the list of roles.</summary>
    ''' <returns>A dataset of roles.</returns>
    Public Function GetRoles() As DataSet
        ' Initialize variables
        Dim ds As DataSet = Nothing
        Dim clog As ApiException = mCPEx.Clone
        clog.SetSource(New System.Diagnostics.StackFrame)

        Try
            ds = executeDataSet("Select RoleId, Name, Description From Role WITH (NOLOCK) order by Name", Nothing)

        Catch ex As Exception
            clog.CopyError(ex, True)
        Finally
            clog.WriteLogs(False)
        End Try

        ' If everything was good, return the dataset.
        Return ds
    End Function


    ''' <summary>
    ''' Returns Code and Description of non-deleted employee types, ordered by description.
    ''' </summary>
    Public Function GetEmployeeTypes() As DataSet
        ' Initialize variables
        Dim ds As DataSet = Nothing
        Dim clog As ApiException = mCPEx.Clone
        clog.SetSource(New System.Diagnostics.StackFrame)

        Try
            ds = executeDataSet("SELECT Code, Description FROM EmployeeType WITH (NOLOCK) WHERE Deleted = 0 ORDER BY description", Nothing)
        Catch ex As Exception
            clog.CopyError(ex, True)
        Finally
            clog.WriteLogs(False)
        End Try

        ' If everything was good, return the dataset.
        Return ds
    End Function


    ''' <summary>
    ''' Returns Code and Description of every payroll cycle, ordered by description. There is no
    ''' Deleted filter.
    ''' </summary>
    Public Function GetPayrollCycle() As DataSet
        ' Initialize variables
        Dim ds As DataSet = Nothing
        Dim clog As ApiException = mCPEx.Clone
        clog.SetSource(New System.Diagnostics.StackFrame)

        Try
            ds = executeDataSet("SELECT Code, Description FROM PayrollCycle WITH (NOLOCK) order by Description", Nothing)
        Catch ex As Exception
            clog.CopyError(ex, True)
        Finally
            clog.WriteLogs(False)
        End Try

        ' If everything was good, return the dataset.
        Return ds
    End Function

    ''' <summary>
    ''' Returns Code and Description of every certification cycle, ordered by description. There is
    ''' no Deleted filter.
    ''' </summary>
    Public Function GetCertificationCycle() As DataSet
        ' Initialize variables
        Dim ds As DataSet = Nothing
        Dim clog As ApiException = mCPEx.Clone
        clog.SetSource(New System.Diagnostics.StackFrame)

        Try
            ds = executeDataSet("SELECT Code, Description  FROM CertificationCycle WITH (NOLOCK) order by Description", Nothing)
        Catch ex As Exception
            clog.CopyError(ex, True)
        Finally
            clog.WriteLogs(False)
        End Try

        ' If everything was good, return the dataset.
        Return ds
    End Function

    ''' <summary>
    ''' Lets the database function dbo.F_GetFullName compose a display name from three parts. If
    ''' every part is empty it returns "" without a query. If the query gives no row it records
    ''' error -10 and returns "".
    ''' </summary>
    Public Function GetFullName(ByVal firstName As String, ByVal middleName As String, ByVal lastName As String) As String
        ' Initialize variables
        Dim clog As ApiException = mCPEx.Clone
        clog.SetSource(New System.Diagnostics.StackFrame)
        Dim fullName As String = String.Empty
        Dim ds As DataSet
        Dim al As ArrayList

        Try
            If Len(firstName) > 0 Or Len(middleName) > 0 Or Len(lastName) > 0 Then
                al = New ArrayList
                ' String2DBNull sends empty parts as database nulls, so the database function sees
                ' a missing middle name as null rather than "".
                al.Add(New CPDBParameter("@FirstName", DbType.String, String2DBNull(firstName)))
                al.Add(New CPDBParameter("@MiddleName", DbType.String, String2DBNull(middleName)))
                al.Add(New CPDBParameter("@LastName", DbType.String, String2DBNull(lastName)))

                ds = executeDataSet("SELECT dbo.F_GetFullName(?, ?, ?) FullName", al)
                ' Exactly one result table with at least one row is required. Any other shape is
                ' treated as a failure.
                If Not ds Is Nothing AndAlso ds.Tables.Count = 1 AndAlso ds.Tables(0).Rows.Count > 0 Then
                    fullName = ds.Tables(0).Rows(0)("FullName").ToString
                Else
                    clog.SetError(-10, "", True, "")
                End If

            End If
        Catch ex As Exception
            clog.CopyError(ex, True)
        Finally
            clog.WriteLogs(False)
        End Try

        ' If everything was good, return the name.
        Return fullName
    End Function

    ''' <summary> Gets customer list base on available to all, owned by self, or explicitly authorized.</summary>
    ''' <param name="sResourceId">ResourceId (as String)</param>
    ''' <param name="sSearchString">Optional.Filter by the specified entered string</param>
    ''' <returns>A Dataset of customers</returns>
    ''' <remarks></remarks>
    Public Function GetCustomers(ByVal sResourceId As String, Optional ByVal sSearchString As String = "") As DataSet
        ' Initialize variables
        Dim clog As ApiException = mCPEx.Clone
        clog.SetSource(New System.Diagnostics.StackFrame)
        Dim sSQL As New StringBuilder(500)
        Dim al As New ArrayList
        Dim ds As DataSet = Nothing

        Try
            clog.SetLogs(Albezo.Base.UIBase.CPLogLevelType.Method, sResourceId, "ResourceId:")
            clog.SetLogs(Albezo.Base.UIBase.CPLogLevelType.Method, sSearchString, "sSearchString:")

            '--- Enforce ID validations where possible
            If Not IsValidId(sResourceId, False) Then
                clog.SetError(-7, "[sResourceId]", True, "")
            End If

            '--- CP_ZA_API_aq_CustomerByAccessCheck_noDeliverable
            sSQL.Append(" SELECT DISTINCT c.CustomerId, c.Name ")
            sSQL.Append(" FROM   Customer c WITH (NOLOCK) ")
            ' The first ? marker, the resource passed to the access-check function, is bound to
            ' @UserId, the first parameter added below.
            sSQL.Append("        CROSS APPLY FT_AccessCheckResourceToCustomer(? ,c.CustomerId) f ")
            sSQL.Append(" WHERE  f.Accessible = CAST(1 AS BIT) ")
            sSQL.Append("        AND ( c.CreatedBy = ?  ")
            sSQL.Append("              OR c.AvailableToAll = CAST(1 AS BIT)  ")
            sSQL.Append("              OR ( EXISTS( ")
            sSQL.Append("                           SELECT top 1 1 FROM CustomerAvailableTo CA WITH (NOLOCK)WHERE CA.ResourceId = ? AND CA.CustomerId = C.CustomerId ")
            sSQL.Append("                         ) ")
            sSQL.Append("                 ) ")
            sSQL.Append("             ) ")
            sSQL.Append("        AND c.Deleted = CAST(0 AS BIT) ")

            '--- Defect: B86558. For Expense DBA performance
            al.Add(New CPDBParameter("@UserId", DbType.Guid, String2Guid(sResourceId, False)))
            al.Add(New CPDBParameter("@CreatedBy", DbType.Guid, String2Guid(sResourceId, False)))
            al.Add(New CPDBParameter("@ResourceId", DbType.Guid, String2Guid(sResourceId, False)))

            ' The search is a prefix match that ignores case, because both sides are upper-cased.
            ' For example, "ab" becomes the pattern 'AB%'. A literal % or _ in the search has to
            ' be prefixed with | because of the ESCAPE clause.
            If sSearchString.Length > 0 Then
                ' This clause refers to @filter by name, while the earlier markers are ?. The
                ' parameter added just below carries that name.
                sSQL.Append(" AND UPPER(c.Name) LIKE @filter + '%' ESCAPE '|' ")
                al.Add(New CPDBParameter("@filter", DbType.String, sSearchString.ToUpper))
            End If

            sSQL.Append(" ORDER BY c.Name ")
            ds = executeDataSet(sSQL.ToString, al)

        Catch ex As Exception
            ds = Nothing
            clog.CopyError(ex, True)
        Finally
            clog.WriteLogs(False)
            al = Nothing
        End Try

        Return ds

    End Function

    ''' <summary>Gets the list of customers who have active projects.</summary>
    ''' <returns>Dataset object.</returns>
    ''' <remarks></remarks>
    Public Function GetCustomers(ByVal sResourceId As Guid, Optional ByVal sSearchString As String = "") As DataSet
        Dim clog As ApiException = mCPEx.Clone
        clog.SetSource(New System.Diagnostics.StackFrame)

        Dim ds As DataSet = Nothing
        Dim sSQL As New StringBuilder(500)
        Dim al As New ArrayList

        Try
            clog.SetLogs(Albezo.Base.UIBase.CPLogLevelType.Method, sResourceId.ToString, "sResourceId:")
            clog.SetLogs(Albezo.Base.UIBase.CPLogLevelType.Method, sSearchString, "sSearchString:")

            '--- Enforce ID validations where possible
            If Not IsValidId(sResourceId.ToString, False) Then
                clog.SetError(-7, "The ResourceId is not valid.", True, "")
            End If

            '--- APIExpense_GetApplicableCustomers
            '--- CP_ZA_API_aq_CustomerByAccessCheck
            sSQL.Append(" SELECT DISTINCT c.CustomerId, c.Name ")
            ' vbTab adds only whitespace to the statement.
            sSQL.Append(" FROM " + vbTab + " Customer c WITH (NOLOCK) INNER JOIN Engagement e WITH (NOLOCK) ")
            sSQL.Append("           ON c.CustomerId = e.CustomerId AND c.Deleted = CAST(0 AS BIT) AND e.Deleted = CAST(0 AS BIT) ")
            sSQL.Append("        INNER JOIN Project p WITH (NOLOCK) ON e.EngagementId = p.EngagementId AND p.Deleted = CAST(0 AS BIT) ")
            ' The resource id is the only ? marker. It goes to the function that lists the
            ' projects this resource can expense.
            sSQL.Append("        INNER JOIN dbo.FT_GetExpenseableProjects(?) tt ON p.ProjectId = tt.ProjectId and tt.enableProject = 1 ")

            al.Add(New CPDBParameter("@ResourceId", DbType.Guid, sResourceId))

            ' WHERE is used here because the statement has no WHERE clause yet. The sibling
            ' methods append AND to an existing WHERE.
            If sSearchString.Length > 0 Then
                sSQL.Append(" WHERE UPPER(c.Name) LIKE @filter + '%' ESCAPE '|' ")
                al.Add(New CPDBParameter("@filter", DbType.String, sSearchString.ToUpper))
            End If

            sSQL.Append(" ORDER BY c.Name ")

            ds = executeDataSet(sSQL.ToString, al)

        Catch ex As Exception
            ds = Nothing
            clog.CopyError(ex, True)
        Finally
            clog.WriteLogs(False)
            al = Nothing
        End Try

        Return ds
    End Function
    ''' <summary>Gets the list of engagements of the selected customer - Which has active projects.</summary>
    ''' <returns>Dataset object holding the corresponding conde.</returns>
    ''' <remarks></remarks>
    Public Function GetEngagements(ByVal sResourceId As String, ByVal sCustomerId As String, Optional ByVal sSearchString As String = "") As DataSet

        'Initial variables
        Dim clog As ApiException = mCPEx.Clone
        clog.SetSource(New System.Diagnostics.StackFrame)
        Dim sSQL As New StringBuilder(500)
        Dim al As New ArrayList
        Dim ds As DataSet = Nothing
        Try
            clog.SetLogs(Albezo.Base.UIBase.CPLogLevelType.Method, sResourceId, "sResourceId:")
            clog.SetLogs(Albezo.Base.UIBase.CPLogLevelType.Method, sCustomerId, "sCustomerId:")
            clog.SetLogs(Albezo.Base.UIBase.CPLogLevelType.Method, sSearchString, "sSearchString:")

            '--- Enforce ID validations where possible
            If Not IsValidId(sResourceId, False) Then
                clog.SetError(-7, "The ResourceId is not valid.", True, "")
            End If
            If Not IsValidId(sCustomerId, False) Then
                clog.SetError(-7, "The CustomerId is not valid.", True, "")
            End If

            '--- CP_ZA_API_aq_EngagementByCustomerAccessCheck
            sSQL.Append(" SELECT DISTINCT e.EngagementId, e.Name ")
            sSQL.Append(" FROM " + vbTab + " Customer c WITH (NOLOCK) INNER JOIN Engagement e WITH (NOLOCK) ")
            sSQL.Append("           ON c.CustomerId = e.CustomerId AND c.Deleted = CAST(0 AS BIT) AND e.Deleted = CAST(0 AS BIT) ")
            sSQL.Append("        INNER JOIN Project p WITH (NOLOCK) ON e.EngagementId = p.EngagementId AND p.Deleted = CAST(0 AS BIT) ")
            sSQL.Append("        INNER JOIN dbo.FT_GetExpenseableProjects(?) tt ON p.ProjectId = tt.ProjectId AND tt.enableProject = CAST(1 AS BIT)  ")
            sSQL.Append(" WHERE  c.CustomerId = ? ")

            ' Parameter order matches the markers: the resource for the function first, then the
            ' customer in the WHERE clause.
            al.Add(New CPDBParameter("@ResourceId", DbType.Guid, String2Guid(sResourceId, False)))

            al.Add(New CPDBParameter("@CustomerId", DbType.Guid, String2Guid(sCustomerId, False)))

            ' The prefix filter is appended after the WHERE clause, so it uses AND.
            If sSearchString.Length > 0 Then
                sSQL.Append(" AND UPPER(e.Name) LIKE @filter + '%' ESCAPE '|' ")
                al.Add(New CPDBParameter("@filter", DbType.String, sSearchString.ToUpper))
            End If

            sSQL.Append(" ORDER BY e.Name ")

            ds = executeDataSet(sSQL.ToString, al)

        Catch ex As Exception
            ds = Nothing
            clog.CopyError(ex, True)
        Finally
            clog.WriteLogs(False)
            al = Nothing
        End Try

        Return ds
    End Function

    ''' <summary>Gets the list of projects of the selected engagement.</summary>
    ''' <returns>Dataset object.</returns>
    ''' <remarks></remarks>
    Public Function GetProjects(ByVal sResourceId As String, ByVal sEngagementId As String, Optional ByVal sSearchString As String = "") As DataSet
        Dim clog As ApiException = mCPEx.Clone
        clog.SetSource(New System.Diagnostics.StackFrame)

        Dim ds As DataSet = Nothing
        Dim sSQL As New StringBuilder(500)
        Dim al As New ArrayList

        Try
            clog.SetLogs(Albezo.Base.UIBase.CPLogLevelType.Method, sResourceId, "sResourceId:")
            clog.SetLogs(Albezo.Base.UIBase.CPLogLevelType.Method, sEngagementId, "sEngagementId:")
            clog.SetLogs(Albezo.Base.UIBase.CPLogLevelType.Method, sSearchString, "sSearchString:")

            '--- Enforce ID validations where possible
            If Not IsValidId(sResourceId, False) Then
                clog.SetError(-7, "The ResourceId is not valid.", True, "")
            End If
            If Not IsValidId(sEngagementId, False) Then
                clog.SetError(-7, "The EngagementId is not valid.", True, "")
            End If

            '--- CP_ZA_API_aq_ProjectByEngagementAccessCheck
            sSQL.Append(" SELECT DISTINCT p.ProjectId, p.Name ")
            sSQL.Append(" FROM " + vbTab + " Customer c WITH (NOLOCK) INNER JOIN Engagement e WITH (NOLOCK) ")
            sSQL.Append("           ON c.CustomerId = e.CustomerId AND c.Deleted = CAST(0 AS BIT) AND e.Deleted = CAST(0 AS BIT) ")
            sSQL.Append("        INNER JOIN Project p WITH (NOLOCK) ON e.EngagementId = p.EngagementId AND p.Deleted = CAST(0 AS BIT) ")
            sSQL.Append("        INNER JOIN dbo.FT_GetExpenseableProjects(?) tt ON p.ProjectId = tt.ProjectId AND tt.enableProject = CAST(1 AS BIT) ")
            sSQL.Append(" WHERE  e.EngagementId = ? ")

            ' Parameter order matches the markers: the resource for the function first, then the
            ' engagement in the WHERE clause.
            al.Add(New CPDBParameter("@ResourceId", DbType.Guid, String2Guid(sResourceId, False)))
            al.Add(New CPDBParameter("@EngagementId", DbType.Guid, String2Guid(sEngagementId, False)))

            If sSearchString.Length > 0 Then
                sSQL.Append(" AND UPPER(p.Name) LIKE @filter + '%' ESCAPE '|' ")
                al.Add(New CPDBParameter("@filter", DbType.String, sSearchString.ToUpper))
            End If

            sSQL.Append(" ORDER BY p.Name ")

            ds = executeDataSet(sSQL.ToString, al)

        Catch ex As Exception
            ds = Nothing
            clog.CopyError(ex, True)
        Finally
            clog.WriteLogs(False)
            al = Nothing
        End Try

        Return ds
    End Function

    ''' <summary>Gets the list of tasks of the selected project.</summary>
    ''' <returns>Dataset object.</returns>
    ''' <remarks></remarks>
    Public Function GetTasks(ByVal sResourceId As String, ByVal sProjectId As String, Optional ByVal sSearchString As String = "") As DataSet
        Dim clog As ApiException = mCPEx.Clone
        clog.SetSource(New System.Diagnostics.StackFrame)

        Dim ds As DataSet = Nothing
        Dim sSQL As New StringBuilder(500)
        Dim al As New ArrayList

        Try
            clog.SetLogs(Albezo.Base.UIBase.CPLogLevelType.Method, sResourceId, "sResourceId:")
            clog.SetLogs(Albezo.Base.UIBase.CPLogLevelType.Method, sProjectId, "sProjectId:")
            clog.SetLogs(Albezo.Base.UIBase.CPLogLevelType.Method, sSearchString, "sSearchString:")

            '--- Enforce ID validations where possible
            If Not IsValidId(sResourceId, False) Then
                clog.SetError(-7, "The ResourceId is not valid.", True, "")
            End If
            If Not IsValidId(sProjectId, False) Then
                clog.SetError(-7, "The ProjectId is not valid.", True, "")
            End If

            sSQL.Append(" SELECT t.TaskId, t.Name ")
            sSQL.Append(" FROM " + vbTab + " Tasks t WITH (NOLOCK) INNER JOIN TaskAssignment ta WITH (NOLOCK) ")
            sSQL.Append("           ON t.TaskId = ta.TaskId AND t.Deleted = CAST(0 AS BIT) ")
            ' The project marker comes before the resource marker, so the parameters below are
            ' added in that order. This is the reverse of the order used in GetProjects.
            sSQL.Append(" WHERE  t.ProjectId = ? AND ta.ResourceId = ? ")
            '--- B435396 - QA0332 - Returning locked tasks. The locked field for Tasks and TaskAssignment must be set to false.
            sSQL.Append("        AND t.locked = CAST(0 AS BIT) AND ta.locked = CAST(0 AS BIT) AND ta.Deleted = CAST(0 AS BIT) ")

            al.Add(New CPDBParameter("@ProjectId", DbType.Guid, String2Guid(sProjectId, False)))
            al.Add(New CPDBParameter("@ResourceId", DbType.Guid, String2Guid(sResourceId, False)))

            If sSearchString.Length > 0 Then
                sSQL.Append(" AND UPPER(t.Name) LIKE @filter + '%' ESCAPE '|' ")
                al.Add(New CPDBParameter("@filter", DbType.String, sSearchString.ToUpper))
            End If

            sSQL.Append(" ORDER BY t.Name ")

            ds = executeDataSet(sSQL.ToString, al)

        Catch ex As Exception
            ds = Nothing
            clog.CopyError(ex, True)
        Finally
            clog.WriteLogs(False)
            al = Nothing
        End Try

        Return ds
    End Function

    ''' <summary>Gets the list of fixed fees of the selected engagement.</summary>
    ''' <returns>Dataset object holding the corresponding conde.</returns>
    ''' <remarks></remarks>
    Public Function GetFixedFees(ByVal sEngagementId As String) As DataSet
        Dim clog As ApiException = mCPEx.Clone
        clog.SetSource(New System.Diagnostics.StackFrame)

        Dim ds As DataSet = Nothing
        Dim sSQL As New StringBuilder(500)
        Dim al As New ArrayList

        Try
            clog.SetLogs(Albezo.Base.UIBase.CPLogLevelType.Method, sEngagementId, "sEngagementId:")

            '--- Enforce ID validations where possible
            If Not IsValidId(sEngagementId, False) Then
                clog.SetError(-7, "[sEngagementId]", True, "")
            End If

            '--- CP_ZA_API_aq_FixedFeeScheduleByEng
            sSQL.Append(" SELECT FixedFeeID, LEFT(ISNULL(Deliverable,''),20) + ' | ' +  CAST(ISNULL(BillingDate,'') AS VARCHAR(12)) + ' | ' + CAST(ISNULL(BillingAmount,0) AS VARCHAR(20)) AS FixedFeeDescription ")
            sSQL.Append(" FROM   FixedFeeSchedule WITH (NOLOCK) ")
            sSQL.Append(" WHERE  EngagementId = ? AND Deleted = CAST(0 AS BIT) AND AllowTaskLink = CAST(1 AS BIT) ")
            ' Sorting on the composed text orders the rows by the deliverable prefix first.
            sSQL.Append(" ORDER BY FixedFeeDescription ")

            al.Add(New CPDBParameter("@EngagementId", DbType.Guid, String2Guid(sEngagementId, False)))

            ds = executeDataSet(sSQL.ToString, al)

        Catch ex As Exception
            ds = Nothing
            clog.CopyError(ex, True)
        Finally
            clog.WriteLogs(False)
            al = Nothing
        End Try

        Return ds
    End Function

    ''' <summary>Wrapper for aq_MetadataMandatoryEntityFields.  This is a temporary stored proc
    ''' that will be deprecated once the change is made to retrieve the required entity attributes from
    ''' CP Services.</summary>
    ''' <returns>Dataset object.</returns>
    ''' <remarks>This method can be called through ASP or .NET applications.</remarks>
    Friend Function GetMetadataMandatoryEntityFields(ByVal sEntity As String) As DataSet
        Dim clog As ApiException = mCPEx.Clone
        clog.SetSource(New System.Diagnostics.StackFrame)
        clog.SetLogs(Albezo.Base.UIBase.CPLogLevelType.Data, "Mandatory fields", "[GetMetadataMandatoryEntityFields]")
        Dim ds As DataSet = Nothing

        Try
            clog.SetLogs(Albezo.Base.UIBase.CPLogLevelType.Method, sEntity, "sEntity:")

            If sEntity.Length = 0 Then
                clog.SetError(-7, "The Entity is not valid.", True, "")
            End If

            Dim al As New ArrayList
            al.Add(New CPDBParameter("@Entity", DbType.String, sEntity))

            ds = executeDataSet("API_GetMetadataMandatoryEntityFields", al, CommandType.StoredProcedure)

        Catch ex As Exception
            ds = Nothing
            clog.CopyError(ex, True)
        Finally
            ' The clone is copied into mCPEx on every call and its log is written.
            mCPEx.CopyError(clog, False)
            clog.WriteLogs(False)
            clog = Nothing
        End Try

        'Return the ds
        Return ds
    End Function

    ''' <summary>Wrapper for aq_MetadataHiddenEntityFields.  This is a temporary stored proc
    ''' that will be deprecated once the change is made to retrieve the required entity attributes from
    ''' CP Services.</summary>
    ''' <returns>Dataset object.</returns>
    ''' <remarks>This method can be called through ASP or .NET applications.</remarks>
    Friend Function GetMetadataHiddenEntityFields(ByVal sEntity As String) As DataSet
        Dim clog As ApiException = mCPEx.Clone
        clog.SetSource(New System.Diagnostics.StackFrame)
        clog.SetLogs(Albezo.Base.UIBase.CPLogLevelType.Data, "Hidden fields", "[GetMetadataHiddenEntityFields]")
        Dim ds As DataSet = Nothing

        Try
            clog.SetLogs(Albezo.Base.UIBase.CPLogLevelType.Method, sEntity, "sEntity:")

            If sEntity.Length = 0 Then
                clog.SetError(-7, "The Entity is not valid.", True, "")
            End If

            Dim al As New ArrayList
            al.Add(New CPDBParameter("@Entity", DbType.String, sEntity))

            ds = executeDataSet("API_GetMetadataHiddenEntityFields", al, CommandType.StoredProcedure)

        Catch ex As Exception
            ds = Nothing
            clog.CopyError(ex, True)
        Finally
            mCPEx.CopyError(clog, False)
            clog.WriteLogs(False)
            clog = Nothing
        End Try

        'Return the ds
        Return ds
    End Function

    ''' <summary>
    ''' Returns the UDF XML for an entity, or for one record of it, in the format chosen by
    ''' retOption. Expense requests go to ApiUDF2; every other whitelisted entity goes to ApiUDF.
    ''' Both get the same connection and identifiers before GetUDF is called.
    ''' </summary>
    Public Function GetUDF(ByVal entity As CPEntity, Optional ByVal retOption As CPUDFReturnType = CPUDFReturnType.UDFStructureByText _
                            , Optional ByVal entityId As String = "", Optional ByVal additionalId As String = "", Optional ByVal actionResourceId As String = "") As String
        Dim clog As ApiException = mCPEx.Clone
        clog.SetSource(New System.Diagnostics.StackFrame)
        Dim sxmlUDF As String = String.Empty

        Try

            clog.SetLogs(Albezo.Base.UIBase.CPLogLevelType.Method, CByte(entity), "entity")
            clog.SetLogs(Albezo.Base.UIBase.CPLogLevelType.Method, CByte(retOption), "retOption")
            clog.SetLogs(Albezo.Base.UIBase.CPLogLevelType.Method, entityId, "entityId")
            clog.SetLogs(Albezo.Base.UIBase.CPLogLevelType.Method, additionalId, "additionalId")
            clog.SetLogs(Albezo.Base.UIBase.CPLogLevelType.Method, actionResourceId, "actionResourceId")

            ' An entity outside the UDF whitelist records API_INVALID_ENTITY. This is checked
            ' before the connection.
            If Not validateUDFEntity(entity) Then
                clog.SetError(CPError.API_INVALID_ENTITY, "[entity]")
            End If

            validateConnection()
            '09/24/2020 Added IF to call ApiUDF2 for Expense
            If entity = CPEntity.Expense Then
                Dim oUDF As New ApiUDF2
                With oUDF
                    .CPConnection = mCPCon
                    .Entity = entity
                    .EntityId = entityId
                    .AdditionalId = additionalId
                    .ResourceId = actionResourceId
                    .CPClientCulture = mClientCulture
                    sxmlUDF = .GetUDF(retOption)
                    clog.SetLogs(Albezo.Base.UIBase.CPLogLevelType.Result, sxmlUDF, "GetUDF returns")
                End With
                ' Each UDF helper object is disposed once its result has been read.
                oUDF.Dispose()
            Else
                Dim oUDF As New ApiUDF
                With oUDF
                    .CPConnection = mCPCon
                    .Entity = entity
                    .EntityId = entityId
                    .AdditionalId = additionalId
                    .ResourceId = actionResourceId
                    sxmlUDF = .GetUDF(retOption)
                    clog.SetLogs(Albezo.Base.UIBase.CPLogLevelType.Result, sxmlUDF, "GetUDF returns")
                End With
                oUDF.Dispose()

            End If

        Catch ex As Exception
            ' Any exception gives an empty string. The error goes into mCPEx through the Finally
            ' block.
            sxmlUDF = String.Empty
            clog.CopyError(ex)
        Finally
            If clog.HasError() Then
                mCPEx.CopyError(clog)
                clog.WriteLogs(False)
            End If
            clog.Dispose()
        End Try
        Return sxmlUDF
    End Function
    ''' <summary>
    ''' Builds a UDF helper from the properties carried in the caller's UDF XML, then returns that
    ''' UDF in retOption format. This path always uses ApiUDF and never routes by entity.
    ''' </summary>
    Public Function GetUDFByXML(ByVal sxmlUDF As String, Optional ByVal retOption As CPUDFReturnType = CPUDFReturnType.UDFStructureByValue) As String

        'Initial variables
        Dim clog As ApiException = mCPEx.Clone
        clog.SetSource(New System.Diagnostics.StackFrame)
        Dim sxmlUDFB2 As String = String.Empty
        Dim stat As Integer
        Dim oUDF As ApiUDF

        Try
            clog.SetLogs(Albezo.Base.UIBase.CPLogLevelType.Method, sxmlUDF, "sxmlUDF")
            clog.SetLogs(Albezo.Base.UIBase.CPLogLevelType.Method, CByte(retOption), "retOption")

            validateConnection()
            oUDF = New ApiUDF

            With oUDF
                .CPConnection = mCPCon
                ' SetPropertiesByXML returns a status. Only API_NOERR lets GetUDF run; any other
                ' value is recorded as the error and "" is returned.
                stat = .SetPropertiesByXML(sxmlUDF)
                If stat = CPError.API_NOERR Then
                    sxmlUDFB2 = .GetUDF(retOption)
                    clog.SetLogs(Albezo.Base.UIBase.CPLogLevelType.Result, sxmlUDFB2, "GetUDFStructureByXML returns")
                Else
                    clog.SetError(stat, "Set UDF object failed.")
                End If
            End With
            oUDF.Dispose()

        Catch ex As Exception
            sxmlUDFB2 = String.Empty
            clog.CopyError(ex)
        Finally
            If clog.HasError() Then
                mCPEx.CopyError(clog)
                clog.WriteLogs(False)
            End If
            clog.Dispose()
        End Try

        Return sxmlUDFB2
    End Function

    ''' <summary>
    ''' Returns the selectable options for one UDF code field. filterFieldsXML, searchString and
    ''' udfXML are passed through to GetCodeOptions unchanged. Expense goes to ApiUDF2, and all
    ''' other entities go to ApiUDF.
    ''' </summary>
    Public Function GetUDFCodeOptions(ByVal entity As CPEntity, ByVal codeName As String, Optional ByVal filterFieldsXML As String = "", Optional ByVal searchString As String = "", Optional ByVal udfXML As String = "", Optional ByVal entityId As String = "", Optional ByVal additionalId As String = "", Optional ByVal actionResourceId As String = "") As String

        Dim clog As ApiException = mCPEx.Clone
        clog.SetSource(New System.Diagnostics.StackFrame)
        Dim sUDF As String = String.Empty

        Try

            clog.SetLogs(Albezo.Base.UIBase.CPLogLevelType.Method, CByte(entity), "entity")
            clog.SetLogs(Albezo.Base.UIBase.CPLogLevelType.Method, codeName, "codeName")
            clog.SetLogs(Albezo.Base.UIBase.CPLogLevelType.Method, filterFieldsXML, "filterFieldsXML")
            clog.SetLogs(Albezo.Base.UIBase.CPLogLevelType.Method, searchString, "searchString")
            clog.SetLogs(Albezo.Base.UIBase.CPLogLevelType.Method, udfXML, "udfXML")
            clog.SetLogs(Albezo.Base.UIBase.CPLogLevelType.Method, entityId, "entityId")
            clog.SetLogs(Albezo.Base.UIBase.CPLogLevelType.Method, additionalId, "additionalId")
            clog.SetLogs(Albezo.Base.UIBase.CPLogLevelType.Method, actionResourceId, "actionResourceId")

            If Not validateUDFEntity(entity) Then
                clog.SetError(CPError.API_INVALID_ENTITY, "[entity]")
            End If

            validateConnection()
            '09/24/2020 Added IF to call ApiUDF2 for Expense
            If entity = CPEntity.Expense Then
                Dim oUDF As New ApiUDF2
                With oUDF
                    .CPConnection = mCPCon
                    .Entity = entity
                    .EntityId = entityId
                    .AdditionalId = additionalId
                    .ResourceId = actionResourceId
                    ' The code options call gets all four code arguments in the order the
                    ' signature lists them.
                    sUDF = .GetCodeOptions(codeName, filterFieldsXML, searchString, udfXML)
                    clog.SetLogs(Albezo.Base.UIBase.CPLogLevelType.Result, sUDF, "GetCodeOptions returns")
                End With
                oUDF.Dispose()
            Else
                Dim oUDF As New ApiUDF
                With oUDF
                    .CPConnection = mCPCon
                    .Entity = entity
                    .EntityId = entityId
                    .AdditionalId = additionalId
                    .ResourceId = actionResourceId
                    sUDF = .GetCodeOptions(codeName, filterFieldsXML, searchString, udfXML)
                    clog.SetLogs(Albezo.Base.UIBase.CPLogLevelType.Result, sUDF, "GetCodeOptions returns")
                End With
                oUDF.Dispose()
            End If

        Catch ex As Exception
            sUDF = String.Empty
            clog.CopyError(ex)
        Finally
            If clog.HasError() Then
                mCPEx.CopyError(clog)
                clog.WriteLogs(False)
            End If
            clog.Dispose()
        End Try

        Return sUDF
    End Function

    ''' <summary>
    ''' Returns the filter field XML for one UDF code field. No EntityId is set on either helper, so
    ''' the result depends only on the entity, additionalId and the acting resource.
    ''' </summary>
    Public Function GetUDFFilterFields(ByVal entity As CPEntity, ByVal codeName As String, Optional ByVal additionalId As String = "", Optional ByVal actionResourceId As String = "") As String
        Dim clog As ApiException = mCPEx.Clone
        clog.SetSource(New System.Diagnostics.StackFrame)
        Dim sxmlUDF As String = String.Empty

        Try

            clog.SetLogs(Albezo.Base.UIBase.CPLogLevelType.Method, CByte(entity), "entity")
            clog.SetLogs(Albezo.Base.UIBase.CPLogLevelType.Method, codeName, "codeName")
            clog.SetLogs(Albezo.Base.UIBase.CPLogLevelType.Method, additionalId, "additionalId")
            clog.SetLogs(Albezo.Base.UIBase.CPLogLevelType.Method, actionResourceId, "actionResourceId")

            If Not validateUDFEntity(entity) Then
                clog.SetError(CPError.API_INVALID_ENTITY, "[entity]")
            End If

            validateConnection()
            '09/24/2020 Added IF to call ApiUDF2 for Expense
            If entity = CPEntity.Expense Then
                Dim oUDF As New ApiUDF2
                With oUDF
                    .CPConnection = mCPCon
                    .Entity = entity
                    .AdditionalId = additionalId
                    .ResourceId = actionResourceId
                    sxmlUDF = .GetFilterFields(codeName)
                    clog.SetLogs(Albezo.Base.UIBase.CPLogLevelType.Result, sxmlUDF, "GetFilterFields returns")
                End With
                oUDF.Dispose()
            Else
                Dim oUDF As New ApiUDF
                With oUDF
                    .CPConnection = mCPCon
                    .Entity = entity
                    .AdditionalId = additionalId
                    .ResourceId = actionResourceId
                    sxmlUDF = .GetFilterFields(codeName)
                    clog.SetLogs(Albezo.Base.UIBase.CPLogLevelType.Result, sxmlUDF, "GetFilterFields returns")
                End With
                oUDF.Dispose()

            End If

        Catch ex As Exception
            sxmlUDF = String.Empty
            clog.CopyError(ex)
        Finally
            If clog.HasError() Then
                mCPEx.CopyError(clog)
                clog.WriteLogs(False)
            End If
            clog.Dispose()
        End Try
        Return sxmlUDF
    End Function

    '''<summary>Save UDF to database. Year attribute for each period is required in XML string. </summary> 
    '''<returns>Saving UDF succeeds or fails depends on return code, 0 = sucess, otherwise < 0. </returns> 
    '''<remarks>This method can be called from ASP or .NET.</remarks>     
    Public Function SaveUDF(ByVal sxmlUDF As String, Optional ByVal needValidate As Boolean = True, Optional ByVal bypassMetadata As Albezo.Base.UIBase.CPMetadataCheck = Albezo.Base.UIBase.CPMetadataCheck.NoMetadataCheck) As Integer
        Dim clog As ApiException = mCPEx.Clone
        clog.SetSource(New System.Diagnostics.StackFrame)
        ' The status starts as an invalid-document code, so a path that never assigns it still
        ' reports failure.
        Dim stat As Integer = CPError.API_INVALID_DOCUMENT
        Dim entity As Byte  '---This variable is taking only the first entity in the cpudfstruct

        Try
            clog.SetLogs(Albezo.Base.UIBase.CPLogLevelType.Method, sxmlUDF, "sxmlUDF")
            clog.SetLogs(Albezo.Base.UIBase.CPLogLevelType.Method, needValidate, "needValidate")
            clog.SetLogs(Albezo.Base.UIBase.CPLogLevelType.Method, CByte(bypassMetadata), "bypassMetadata")

            ' Validation of an empty structure is refused up front with a missing-parameter error.
            If needValidate And Len(sxmlUDF) = 0 Then
                clog.SetError(CPError.API_MISSING_COMPULSORY_PARAMETER, "Can not validate UDF while the UDF string is empty. [sxmlUDF]")
            End If

            validateConnection()

            'This piece of code determines the Entity of the Cpudfstruct passed and only if its Expense we switch to the newer transactional method of saving expense UDFs
            Dim udfObject As XElement

            ' XElement.Parse throws on empty or malformed XML. The Catch then sets the status to
            ' -1.
            udfObject = XElement.Parse(sxmlUDF)

            ' Without an <entity> child, entity stays 0 and the ApiUDF path is taken.
            ' EntityName2Byte turns the entity name text into its byte value.
            If udfObject.Element("entity") IsNot Nothing Then
                entity = EntityName2Byte(udfObject.Element("entity").Value.ToString)
            End If

            '09/24/2020 Added IF to call ApiUDF2 for Expense
            If entity = CPEntity.Expense Then
                Dim oUDF3 As New ApiUDF2

                ' The Expense path loads the XML and calls Save(True) without a separate Validate
                ' step. needValidate only decides whether the caller's metadata-check mode or
                ' NoMetadataCheck is applied.
                With oUDF3
                    .CPConnection = mCPCon
                    stat = .GetFromXML(sxmlUDF)
                    clog.SetLogs(Albezo.Base.UIBase.CPLogLevelType.Data, stat, "GetFromXML() returns:")
                    If stat = CPError.API_NOERR Then
                        If needValidate Then
                            .MetadataCheck = bypassMetadata
                        Else
                            .MetadataCheck = Albezo.Base.UIBase.CPMetadataCheck.NoMetadataCheck
                        End If
                        stat = .Save(True)
                    End If
                    clog.SetLogs(Albezo.Base.UIBase.CPLogLevelType.Result, stat, "")
                End With
                oUDF3.Dispose()
            Else
                Dim oUDF As New ApiUDF
                ' The other path loads the XML, runs Validate only when needValidate is True, and
                ' calls Save(False) only if every step so far returned API_NOERR. For example,
                ' with needValidate False a successful load goes straight to Save.
                With oUDF
                    .CPConnection = mCPCon
                    stat = .GetFromXML(sxmlUDF)
                    clog.SetLogs(Albezo.Base.UIBase.CPLogLevelType.Data, stat, "GetFromXML() returns:")
                    If stat = CPError.API_NOERR Then
                        If needValidate Then
                            .MetadataCheck = bypassMetadata
                            stat = .Validate
                            clog.SetLogs(Albezo.Base.UIBase.CPLogLevelType.Data, stat, "ValidateUDF() returns:")
                        End If
                    End If
                    If stat = CPError.API_NOERR Then
                        clog.SetLogs(Albezo.Base.UIBase.CPLogLevelType.Data, "UDF validation passed.", "")
                        stat = .Save(False)
                    End If
                    clog.SetLogs(Albezo.Base.UIBase.CPLogLevelType.Result, stat, "")
                End With
                oUDF.Dispose()

            End If

            ' Any non-success status, whether from loading, validation or saving, becomes an error
            ' with this message and is merged into mCPEx.
            If stat <> CPError.API_NOERR Then
                clog.SetError(stat, "SaveUDF failed.")
            End If

        Catch ex As Exception
            stat = -1
            clog.CopyError(ex)
        Finally
            If clog.HasError() Then
                mCPEx.CopyError(clog)
                clog.WriteLogs(False)
            End If
            clog.Dispose()
        End Try
        Return stat
    End Function

    ''' <returns>Saving UDF succeeds or fails depends on return code, 0 = sucess, otherwise < 0. </returns> 
    '''<remarks>This method can be called from ASP or .NET.</remarks>     
    Public Function SaveUDF(ByVal entity As CPEntity, ByVal entityId As String, ByVal sxmlUDF As String, Optional ByVal additionalId As String = "", Optional ByVal needValidate As Boolean = True, Optional ByVal bypassMetadata As Albezo.Base.UIBase.CPMetadataCheck = Albezo.Base.UIBase.CPMetadataCheck.NoMetadataCheck) As Integer
        Dim clog As ApiException = mCPEx.Clone
        clog.SetSource(New System.Diagnostics.StackFrame)
        Dim stat As Integer = CPError.API_INVALID_DOCUMENT


        Try

            clog.SetLogs(Albezo.Base.UIBase.CPLogLevelType.Method, CByte(entity), "entity")
            clog.SetLogs(Albezo.Base.UIBase.CPLogLevelType.Method, entityId, "entityId")
            clog.SetLogs(Albezo.Base.UIBase.CPLogLevelType.Method, sxmlUDF, "sxmlUDF")
            clog.SetLogs(Albezo.Base.UIBase.CPLogLevelType.Method, additionalId, "additionalId")
            clog.SetLogs(Albezo.Base.UIBase.CPLogLevelType.Method, needValidate, "needValidate")
            clog.SetLogs(Albezo.Base.UIBase.CPLogLevelType.Method, CByte(bypassMetadata), "bypassMetadata")

            If Not validateUDFEntity(entity) Then
                clog.SetError(CPError.API_INVALID_ENTITY, "[entity]")
            End If

            If Not IsValidId(entityId) Then
                clog.SetError(CPError.API_INVALID_ID, "[entityId]")
            End If

            If needValidate And Len(sxmlUDF) = 0 Then
                clog.SetError(CPError.API_MISSING_COMPULSORY_PARAMETER, "Can not validate UDF while the UDF string is empty. [sxmlUDF]")
            End If
            validateConnection()

            stat = -77
            '09/24/2020 Added IF to call ApiUDF2 for Expense
            If entity = CPEntity.Expense Then
                Dim oUDF3 As New ApiUDF2
                With oUDF3
                    .CPConnection = mCPCon
                    .Entity = entity
                    .EntityId = entityId
                    .AdditionalId = additionalId
                    .sxmlUDFFields = sxmlUDF
                    ' Resetting the status to 0 means that, when validation is skipped on the
                    ' ApiUDF path, the API_NOERR test lets Save run. The XML comment above gives 0
                    ' as the success code.
                    stat = 0
                    If needValidate Then
                        .MetadataCheck = bypassMetadata
                    Else
                        .MetadataCheck = Albezo.Base.UIBase.CPMetadataCheck.NoMetadataCheck
                    End If
                    stat = .Save(True)
                    clog.SetLogs(Albezo.Base.UIBase.CPLogLevelType.Result, stat, "")
                End With
                oUDF3.Dispose()
            Else
                Dim oUDF As New ApiUDF
                With oUDF
                    .CPConnection = mCPCon
                    .Entity = entity
                    .EntityId = entityId
                    .AdditionalId = additionalId
                    .sxmlUDFFields = sxmlUDF
                    stat = 0

                    ' Only the ApiUDF path runs Validate before saving. The ApiUDF2 path hands the
                    ' metadata-check mode to Save(True) instead.
                    If needValidate Then
                        .MetadataCheck = bypassMetadata
                        stat = .Validate
                        clog.SetLogs(Albezo.Base.UIBase.CPLogLevelType.Data, stat, "ValidateUDF() returns:")
                    End If
                    If stat = CPError.API_NOERR Then
                        clog.SetLogs(Albezo.Base.UIBase.CPLogLevelType.Data, "UDF validation passed.", "")
                        stat = .Save(False)
                    End If
                    clog.SetLogs(Albezo.Base.UIBase.CPLogLevelType.Result, stat, "")
                End With
                oUDF.Dispose()
            End If

            If stat <> CPError.API_NOERR Then
                clog.SetError(stat, "SaveUDF failed.")
            End If

        Catch ex As Exception
            stat = -1
            clog.CopyError(ex)
        Finally
            If clog.HasError() Then
                mCPEx.CopyError(clog)
                clog.WriteLogs(False)
            End If
            clog.Dispose()
        End Try
        Return stat
    End Function

    ''' <returns>Deleting UDF succeeds or fails depends on return code, 0 = sucess, otherwise < 0. </returns> 
    '''<remarks>This method can be called from ASP or .NET.</remarks>     
    Public Function DeleteUDF(ByVal entity As CPEntity, ByVal entityId As String, Optional ByVal actionResourceId As String = "") As Integer
        Dim clog As ApiException = mCPEx.Clone
        clog.SetSource(New System.Diagnostics.StackFrame)
        Dim stat As Integer = CPError.API_INVALID_DOCUMENT

        Try

            clog.SetLogs(Albezo.Base.UIBase.CPLogLevelType.Method, CByte(entity), "entity")
            clog.SetLogs(Albezo.Base.UIBase.CPLogLevelType.Method, entityId, "entityId")
            clog.SetLogs(Albezo.Base.UIBase.CPLogLevelType.Method, actionResourceId, "actionResourceId")

            If Not validateUDFEntity(entity) Then
                clog.SetError(CPError.API_INVALID_ENTITY, "[entity]")
            End If
            validateConnection()

            Dim oUDF As New ApiUDF
            With oUDF
                .CPConnection = mCPCon
                .Entity = entity
                .EntityId = entityId
                .ResourceId = actionResourceId
                ' Delete is called with an empty string. The record is identified only by the
                ' Entity, EntityId and ResourceId set just above.
                stat = .Delete("")
                clog.SetLogs(Albezo.Base.UIBase.CPLogLevelType.Result, stat, "DeleteUDF returns")
            End With
            oUDF.Dispose()
        Catch ex As Exception
            stat = -1
            clog.CopyError(ex)
        Finally
            If clog.HasError() Then
                mCPEx.CopyError(clog)
                clog.WriteLogs(False)
            End If
            clog.Dispose()
        End Try
        Return stat
    End Function

    ''' <summary> Validate a cpudfstruct string for a given entity</summary> 
    '''<returns>Validating UDF succeeds or fails depends on return code, 0 = sucess, otherwise < 0. </returns> 
    '''<remarks>This method can be called from ASP or .NET.</remarks>     
    Public Function ValidateUDF(ByVal entity As CPEntity, ByVal sxmlUDF As String, Optional ByVal entityId As String = "",
                            Optional ByVal additionalId As String = "", Optional ByVal metadataCheck As Albezo.Base.UIBase.CPMetadataCheck = Albezo.Base.UIBase.CPMetadataCheck.UseDefault) As Integer
        Dim clog As ApiException = mCPEx.Clone
        clog.SetSource(New System.Diagnostics.StackFrame)
        Dim stat As Integer = CPError.API_INVALID_DOCUMENT

        Try

            ' A missing structure is recorded as a warning rather than an error, and the string is
            ' normalised to "" so that later steps see text, not Nothing.
            If Len(sxmlUDF) = 0 Then
                clog.SetWarnings(CPError.API_INVALID_VALUE, "[sxmlUDF]")
                sxmlUDF = String.Empty
            End If

            ' Optional ids are normalised the same way, so Nothing becomes "" before it is logged
            ' and passed on.
            If Len(entityId) = 0 Then
                entityId = String.Empty
            End If

            If Len(additionalId) = 0 Then
                additionalId = String.Empty
            End If

            clog.SetLogs(Albezo.Base.UIBase.CPLogLevelType.Method, CByte(entity), "entity")
            clog.SetLogs(Albezo.Base.UIBase.CPLogLevelType.Method, sxmlUDF, "sxmlUDF")
            clog.SetLogs(Albezo.Base.UIBase.CPLogLevelType.Method, entityId, "entityId")
            clog.SetLogs(Albezo.Base.UIBase.CPLogLevelType.Method, additionalId, "additionalId")
            clog.SetLogs(Albezo.Base.UIBase.CPLogLevelType.Method, CByte(metadataCheck), "metadataCheck")

            If Not validateUDFEntity(entity) Then
                clog.SetError(CPError.API_INVALID_ENTITY, "[entity]")
            End If

            validateConnection()

            Dim oUDF As New ApiUDF
            With oUDF
                .CPConnection = mCPCon
                .Entity = entity
                .EntityId = entityId
                .AdditionalId = additionalId
                ' The XML goes into sxmlUDF here, whereas the per-record save uses sxmlUDFFields.
                .sxmlUDF = sxmlUDF

                ' With no structure, validation is forced to FullMetadataCheck, so the entity's
                ' metadata rules are checked even though no values were supplied. Otherwise the
                ' caller's mode is used.
                If Len(sxmlUDF) = 0 Then
                    .MetadataCheck = Albezo.Base.UIBase.CPMetadataCheck.FullMetadataCheck
                Else
                    .MetadataCheck = metadataCheck
                End If

                stat = .Validate
                clog.SetLogs(Albezo.Base.UIBase.CPLogLevelType.Result, stat, "")
            End With
            oUDF.Dispose()

        Catch ex As Exception
            stat = -1
            clog.CopyError(ex)
        Finally
            If clog.HasError() Then
                mCPEx.CopyError(clog)
                clog.WriteLogs(False)
            End If
            clog.Dispose()
        End Try
        Return stat
    End Function

    ''' <summary>
    ''' Returns the value that UDF_GetIdentityValues lists for one identity field of an entity
    ''' against the given id, or "". This method builds a new ApiException instead of cloning mCPEx,
    ''' and its errors are logged but never copied into mCPEx.
    ''' </summary>
    Public Function LookupFilterFieldsValue(ByVal entity As CPEntity, ByVal fieldName As String, ByVal id As String) As String
        Dim clog As New ApiException
        clog.SetSource(New System.Diagnostics.StackFrame)

        Dim sFieldValue As String = String.Empty

        Try

            clog.SetLogs(Albezo.Base.UIBase.CPLogLevelType.Method, CByte(entity), "entity")
            clog.SetLogs(Albezo.Base.UIBase.CPLogLevelType.Method, fieldName, "fieldName")
            clog.SetLogs(Albezo.Base.UIBase.CPLogLevelType.Method, id, "id")

            If Not validateUDFEntity(entity) Then
                clog.SetError(CPError.API_INVALID_ENTITY, "[entity]")
            End If

            If Len(fieldName) = 0 Then
                clog.SetError(CPError.API_INVALID_VALUE, "[fieldName]")
            End If

            If Len(id) = 0 Then
                clog.SetError(CPError.API_INVALID_VALUE, "[id]")
            End If
            Dim sSQL As String
            Dim ds As New DataSet
            Dim al As New ArrayList

            sSQL = "UDF_GetIdentityValues"
            ' The entity is sent as its EntityName text, while GetIdByUDFText sends the enum name.
            al.Add(New CPDBParameter("@Entity", DbType.String, EntityName(entity)))
            al.Add(New CPDBParameter("@IdentityName", DbType.String, fieldName))

            ds = executeDataSet(sSQL, al, CommandType.StoredProcedure)

            If Not ds Is Nothing _
            AndAlso ds.Tables.Count > 0 _
            AndAlso ds.Tables(0).Rows.Count > 0 Then
                Dim iLoop As Integer
                Dim sId As String
                ' The rows are scanned in order: column 0 holds the id and column 1 the value. The
                ' first match wins and the loop stops.
                For iLoop = 0 To ds.Tables(0).Rows.Count - 1
                    sId = ds.Tables(0).Rows(iLoop).Item(0).ToString
                    ' When the input id passes ValidatedId, each row id is passed through
                    ' ValidatedId too, so both sides are in the same form before comparing.
                    ' Otherwise the raw row text is compared.
                    If Len(ValidatedId(id)) > 0 Then
                        sId = ValidatedId(sId)
                    End If
                    ' The comparison ignores case, because both sides are lower-cased.
                    If sId.ToLower = id.ToLower Then
                        sFieldValue = ds.Tables(0).Rows(iLoop).Item(1).ToString
                        Exit For
                    End If
                Next

                ds = Nothing
            Else
                sFieldValue = String.Empty
                ' No rows at all is reported as an invalid field name. A row set with no matching
                ' id simply returns "" without an error.
                clog.SetError(CPError.API_INVALID_FIELD, "[fieldname]")
            End If

            al = Nothing
        Catch ex As Exception
            sFieldValue = String.Empty
            clog.CopyError(ex)
        Finally
            If clog.HasError() Then
                clog.WriteLogs(False)
            End If
            clog.Dispose()
        End Try

        Return sFieldValue

    End Function

    ''' <summary>
    ''' Thin wrapper over the shared ApiUDF routine, so COM and script callers can set the
    ''' additional id inside a UDF XML string without creating an ApiUDF.
    ''' </summary>
    Public Function SetAdditionalId(ByVal sxmlUDF As String, ByVal additionalId As String) As String
        Return ApiUDF.SetAdditionalId(sxmlUDF, additionalId)
    End Function

    '''<summary>Validate a cpudfstruct string only.</summary> 
    '''<returns>Validating UDF succeeds or fails depends on return code, 0 = sucess, otherwise < 0. </returns> 
    Public Function ValidateUDF(ByVal sxmlUDF As String, Optional ByVal metadataCheck As Albezo.Base.UIBase.CPMetadataCheck = Albezo.Base.UIBase.CPMetadataCheck.UseDefault) As Integer
        Dim clog As ApiException = mCPEx.Clone
        clog.SetSource(New System.Diagnostics.StackFrame)
        Dim stat As Integer = CPError.API_INVALID_DOCUMENT

        Try

            clog.SetLogs(Albezo.Base.UIBase.CPLogLevelType.Method, sxmlUDF, "sxmlUDF")
            clog.SetLogs(Albezo.Base.UIBase.CPLogLevelType.Method, CByte(metadataCheck), "metadataCheck")

            If Len(sxmlUDF) = 0 Then
                clog.SetError(CPError.API_INVALID_VALUE, "[sxmlUDF]")
            End If

            validateConnection()

            Dim oUDF As New ApiUDF
            With oUDF
                .CPConnection = mCPCon
                stat = .GetFromXML(sxmlUDF)
                If stat = CPError.API_NOERR Then
                    ' The caller's metadata-check mode is applied only after a successful load,
                    ' immediately before Validate.
                    .MetadataCheck = metadataCheck
                    stat = .Validate
                End If
                clog.SetLogs(Albezo.Base.UIBase.CPLogLevelType.Result, stat, "")
            End With
            oUDF.Dispose()
        Catch ex As Exception
            stat = -1
            clog.CopyError(ex)
        Finally
            If clog.HasError() Then
                mCPEx.CopyError(clog)
                clog.WriteLogs(False)
            End If
            clog.Dispose()
        End Try
        Return stat
    End Function

    ''' <summary>Gets the Id by UDF textual value.</summary>
    ''' <returns>Returns unique ID or not found record message.</returns>
    Public Function GetIdByUDFText(ByVal iEntity As CPEntity, ByVal sUDFField As String, ByVal sUDFValue As String) As String
        Dim sIdName As String = String.Empty
        Dim sEntityName As String = String.Empty
        Dim sSQL As String = String.Empty
        Dim sId As String = String.Empty
        Dim ds As New DataSet
        Dim al As New ArrayList
        Dim clog As ApiException = mCPEx.Clone

        ' The frame is used once to set the source and then the reference is dropped.
        Dim st As New System.Diagnostics.StackFrame
        clog.SetSource(st)
        st = Nothing

        Try

            clog.SetLogs(Albezo.Base.UIBase.CPLogLevelType.Method, CByte(iEntity), "[iEntity]")
            clog.SetLogs(Albezo.Base.UIBase.CPLogLevelType.Method, sUDFField, "sUDFField:")
            clog.SetLogs(Albezo.Base.UIBase.CPLogLevelType.Method, sUDFValue, "sUDFValue:")

            ' A zero entity, an empty field name or an empty value records API_INVALID_VALUE.
            If iEntity = 0 Or Len(sUDFField) = 0 Or Len(sUDFValue) = 0 Then
                clog.SetError(CPError.API_INVALID_VALUE)
            End If

            If validateConnection() Then

                ' iEntity.ToString gives the enum member name, such as "Project" for
                ' CPEntity.Project, and that name is what the procedure receives.
                al.Add(New CPDBParameter("@Entity", DbType.String, iEntity.ToString))
                al.Add(New CPDBParameter("@UDFField", DbType.String, sUDFField))
                al.Add(New CPDBParameter("@UDFValue", DbType.String, sUDFValue))

                ds = executeDataSet("API_GetIdByUDFText", al, CommandType.StoredProcedure)

                If Not ds Is Nothing AndAlso ds.Tables.Count > 0 Then

                    ' The row count decides the outcome. Exactly one row gives the id from column
                    ' 0. Zero rows gives a not-found error that includes the entity name in
                    ' lowercase. Two or more rows gives a duplicate error, because the text does
                    ' not identify one record.
                    Select Case ds.Tables(0).Rows.Count
                        Case 0
                            sId = String.Empty
                            clog.SetError(CPError.API_NO_DATA_RETURNED, "The " + iEntity.ToString.ToLower + " cannot be found.")
                        Case 1
                            sId = ds.Tables(0).Rows(0).Item(0).ToString
                        Case Is > 1
                            sId = String.Empty
                            clog.SetError(CPError.API_DUPLICATE_DATA, "The unique UDF text is required.")
                        Case Else
                            sId = String.Empty
                            clog.SetError(CPError.API_INVALID_VALUE)
                    End Select
                Else
                    sId = String.Empty
                    clog.SetError(CPError.API_INVALID_VALUE)
                End If

            End If

        Catch ex As Exception
            sId = String.Empty
            clog.CopyError(ex, False)
        Finally

            ' The clone is copied into mCPEx on every call, and then mCPEx's log is written rather
            ' than the clone's.
            mCPEx.CopyError(clog, False)
            mCPEx.WriteLogs(False)
            clog.Dispose()

            ' The DataSet is disposed here because this method created and owns it.
            If Not ds Is Nothing Then
                ds.Dispose()
                ds = Nothing
            End If
        End Try

        Return sId
    End Function

#End Region
#Region "Scripting Methods"
    ''' <summary>
    ''' Scripting helper that turns a DataSet into XML text through COMUtility, for callers that
    ''' cannot use DataSet objects directly.
    ''' </summary>
    Public Function Dataset2XML(ByVal ds As DataSet) As String
        Return COMUtility.DataSet2XML(ds)
    End Function
    ''' <summary>
    ''' Scripting helper that turns a DataSet into a CPCode through COMUtility, using the named text
    ''' and value columns.
    ''' </summary>
    Public Function Dataset2Code(ByVal ds As DataSet, ByVal textColumn As String, ByVal valueColumn As String) As CPCode
        Return COMUtility.DataSet2Code(ds, textColumn, valueColumn)
    End Function
#End Region
#Region "Common Functions"
    ''' <summary>
    ''' Runs a scalar query and returns True only when the result converts to exactly 1. Any other
    ''' value gives False, and so does a conversion or database failure, which lands in Catch.
    ''' Errors are logged but not merged into mCPEx.
    ''' </summary>
    Friend Function exists(ByVal sSQL As String, ByVal arrCPDBParams As ArrayList) As Boolean
        Dim clog As ApiException = mCPEx.Clone
        clog.SetSource(New System.Diagnostics.StackFrame)
        Dim blExist As Boolean = False

        Try
            If validateConnection() Then
                ' The provider comes from the connection's server settings, unlike GetNameById and
                ' GetLookupFields, which name "SqlClient" directly.
                Dim dbA As New DBAccess(mCPCon.ConnectionString, mCPCon.ServerSettings.ProviderString)
                Dim iOut As Integer
                iOut = CInt(dbA.ExecuteScalar(sSQL, arrCPDBParams, CommandType.Text, 0))
                If iOut = 1 Then
                    blExist = True
                End If
                dbA.ReleaseObjects()
            End If

        Catch ex As Exception
            blExist = False
            clog.CopyError(ex, True)
        Finally
            If clog.HasError Then
                clog.WriteLogs(False)
            End If
            clog.Dispose()
        End Try

        Return blExist
    End Function
    ''' <summary>
    ''' Shared runner behind most lookups in this class. It returns Nothing when the connection
    ''' check fails or the database call throws. Its errors are logged here but not copied into
    ''' mCPEx, so callers see only the Nothing result.
    ''' </summary>
    Friend Function executeDataSet(ByVal sSQL As String, Optional ByVal arrCPDBParams As ArrayList = Nothing, Optional ByVal cmdType As CommandType = CommandType.Text) As DataSet
        Dim clog As ApiException = mCPEx.Clone
        clog.SetSource(New System.Diagnostics.StackFrame)
        Dim ds As DataSet = Nothing

        Try
            If validateConnection() Then
                Dim dbA As New DBAccess(mCPCon.ConnectionString, mCPCon.ServerSettings.ProviderString)
                ' The schema of the result is added to the DataSet. The command type chooses
                ' between SQL text and a stored procedure name.
                ds = dbA.ExecuteDataSet(sSQL, arrCPDBParams, cmdType, MissingSchemaAction.Add, 0)
                dbA.ReleaseObjects()
            End If
        Catch ex As Exception
            clog.CopyError(ex, True)
        Finally
            If clog.HasError Then
                clog.WriteLogs(False)
            End If
            clog.Dispose()
        End Try

        Return ds
    End Function

    ''' <summary>Execute non-query SQL statements. This method logs database execution errors to the event viewer.</summary>
    ''' <param name="sSQL">SQL string.</param>
    ''' <param name="arrCPDBParams">Parameter array list.</param>
    ''' <param name="cmdType">Command type.</param>
    ''' <returns>Integer.</returns>
    ''' <remarks></remarks>
    Friend Function executeNonQuery(ByVal sSQL As String, Optional ByVal arrCPDBParams As ArrayList = Nothing,
                                    Optional ByVal cmdType As CommandType = CommandType.Text) As Integer
        ' Runs a statement or procedure that returns no rows and gives back the count from
        ' DBAccess. It returns -1 when the connection check fails or the call throws.
        Dim clog As ApiException = mCPEx.Clone
        clog.SetSource(New System.Diagnostics.StackFrame)
        Dim dbA As DBAccess = Nothing
        Dim iOut As Integer = -1
        Try
            If validateConnection() Then
                dbA = New DBAccess(mCPCon.ConnectionString, mCPCon.ServerSettings.ProviderString)
                ' This is the only helper here that passes the configured CommandTimeOut. The
                ' others pass 0.
                iOut = dbA.ExecuteNonQuery(sSQL, arrCPDBParams, cmdType, CInt(mCPCon.ServerSettings.CommandTimeOut))
            End If
        Catch ex As Exception
            ' The exception message and the SQL text are wrapped in start and end markers inside
            ' one error message, logged under error code -1.
            clog.SetError(iOut, String.Format("Start executeNonQuery exception: {0} Sql query: {1} End executeNonQuery exception", ex.Message,
                                              sSQL), True, "")
        Finally
            If clog.HasError Then
                clog.WriteLogs(False)
            End If

            ' Released in the Finally block, so the database objects are freed even when the call
            ' throws.
            If dbA IsNot Nothing Then dbA.ReleaseObjects()
            clog.Dispose()
        End Try

        Return iOut
    End Function


    ''' <summary>
    ''' Returns the first value of a scalar query as Object, or Nothing when the connection check
    ''' fails or the call throws. Errors are logged only.
    ''' </summary>
    Friend Function executeScalar(ByVal sSQL As String, Optional ByVal arrCPDBParams As ArrayList = Nothing, Optional ByVal cmdType As CommandType = CommandType.Text) As Object
        Dim clog As ApiException = mCPEx.Clone
        clog.SetSource(New System.Diagnostics.StackFrame)
        Dim o As Object = Nothing

        Try
            If validateConnection() Then
                Dim dbA As New DBAccess(mCPCon.ConnectionString, mCPCon.ServerSettings.ProviderString)
                o = dbA.ExecuteScalar(sSQL, arrCPDBParams, cmdType, 0)
                dbA.ReleaseObjects()
            End If
        Catch ex As Exception
            o = Nothing
            clog.CopyError(ex, True)
        Finally
            If clog.HasError Then
                clog.WriteLogs(False)
            End If
            clog.Dispose()
        End Try

        Return o
    End Function
    ''' <summary>
    ''' Returns column 0 of the single row as text. Anything other than exactly one table with
    ''' exactly one row gives "". For example, a query matching two rows returns "" rather than the
    ''' first value.
    ''' </summary>
    Friend Function lookupSingleField(ByVal sSQL As String, Optional ByVal arrCPDBParams As ArrayList = Nothing, Optional ByVal cmdType As CommandType = CommandType.Text) As String
        Dim clog As ApiException = mCPEx.Clone
        clog.SetSource(New System.Diagnostics.StackFrame)
        Dim sValue As String = String.Empty

        Try
            Dim ds As DataSet
            ' Database errors are already logged inside executeDataSet, which returns Nothing.
            ' This Catch only sees failures in reading the result.
            ds = executeDataSet(sSQL, arrCPDBParams, cmdType)

            If Not ds Is Nothing AndAlso ds.Tables.Count = 1 AndAlso ds.Tables(0).Rows.Count = 1 Then
                sValue = ds.Tables(0).Rows(0).Item(0).ToString
                ds.Dispose()
            End If

        Catch ex As Exception
            sValue = String.Empty
            clog.CopyError(ex, True)
            clog.WriteLogs(False)
        End Try

        Return sValue
    End Function

    Friend Function validateIdExist(ByVal sId As String, ByVal sTableName As String, ByVal sColumnName As String, Optional ByVal iDbType As Integer = DbType.Guid) As Boolean
        Dim clog As ApiException = mCPEx.Clone
        clog.SetSource(New System.Diagnostics.StackFrame)

        Dim sSQL As String
        Dim al As New ArrayList

        Try
            Select Case sTableName
                ' These three tables are checked without the Deleted filter, as the comment below
                ' explains.
                Case "ExpenseGLACenter", "RequestBillingType", "TimeZone"
                    '--- Vendor will not have expensegl center and request billing type tables. Ids should be valid.
                    sSQL = "SELECT 1 FROM " + sTableName + " WITH (NOLOCK) WHERE " + sColumnName + "=?"
                Case Else
                    sSQL = "SELECT 1 FROM " + sTableName + " WITH (NOLOCK) WHERE Deleted=0 AND " + sColumnName + "=?"
            End Select

            ' iDbType is compared with DbType.Guid, so only a Guid column gets String2Guid
            ' conversion. Every other type passes the id text unchanged.
            If iDbType = DbType.Guid Then
                al.Add(New CPDBParameter("@Id", iDbType, String2Guid(sId, False)))
            Else
                al.Add(New CPDBParameter("@Code", iDbType, sId))
            End If

            ' The result is assigned to the function name, which VB returns when the method ends.
            ' The Catch sets it to False.
            validateIdExist = exists(sSQL, al)
            clog.SetLogs(Albezo.Base.UIBase.CPLogLevelType.Result, validateIdExist, "")

        Catch ex As Exception
            validateIdExist = False
            clog.CopyError(ex, True)
        Finally
            If clog.HasError Then
                clog.WriteLogs(False)
            End If
            clog.Dispose()
            al = Nothing
        End Try
    End Function

    ''' <summary>Lock any record and insert in to the RecordLock table.</summary>
    ''' <param name="sRecordType">Record type. Located in RecordLockType table.</param>
    ''' <param name="sRecordId">Record id.</param>
    ''' <param name="sDescription">Descrpition.</param>
    ''' <returns>String. Record lock status.</returns>
    ''' <remarks>Overload sroc should be called at the early stage of any method.</remarks>
    Friend Function lockUnlockRecord(ByVal sRecordType As String, ByVal sRecordId As String, Optional ByVal sDescription As String = "",
                                     Optional ByVal bLock As Boolean = True) As String
        Dim clog As ApiException = New ApiException()
        clog.SetSource(New System.Diagnostics.StackFrame)
        Dim rtnMessage As String = String.Empty
        Dim dsOutput As New DataSet
        Dim al As New ArrayList
        Dim sSql As String = String.Empty

        Try

            clog.SetLogs(Albezo.Base.UIBase.CPLogLevelType.Method, sRecordType, "sRecordType:")
            clog.SetLogs(Albezo.Base.UIBase.CPLogLevelType.Method, sRecordId, "sRecordId:")
            clog.SetLogs(Albezo.Base.UIBase.CPLogLevelType.Method, sDescription, "sDescription:")
            clog.SetLogs(Albezo.Base.UIBase.CPLogLevelType.Method, bLock, "bLock:")

            If bLock = True Then
                al.Add(New CPDBParameter("@RecordType", DbType.String, sRecordType))
                al.Add(New CPDBParameter("@RecordId", DbType.String, sRecordId))
                al.Add(New CPDBParameter("@Description", DbType.String, sDescription))
                ' The current user id is sent as CreatedBy, so the lock is recorded against
                ' whoever is logged on to this connection.
                al.Add(New CPDBParameter("@CreatedBy", DbType.String, mCPCon.AlbezoUserId))
                dsOutput = executeDataSet("LockRecord", al, CommandType.StoredProcedure)

                If Not dsOutput Is Nothing AndAlso dsOutput.Tables.Count > 0 AndAlso dsOutput.Tables(0).Rows.Count > 0 Then
                    ' The second column of the first result row is returned. The value "Nobody" is
                    ' turned into "", so callers get empty text both for that value and when no
                    ' row comes back.
                    rtnMessage = dsOutput.Tables(0).Rows(0).Item(1).ToString
                    If rtnMessage = "Nobody" Then
                        rtnMessage = ""
                    End If
                End If
            Else
                'Unlock cleans any lock belongs the current user.
                sSql = "DELETE RecordLock WHERE UPPER(RecordType)= ? AND RecordId = ? AND CreatedBy = ? "

                al.Add(New CPDBParameter("@RecordType", DbType.String, sRecordType))
                al.Add(New CPDBParameter("@RecordId", DbType.String, sRecordId))

                al.Add(New CPDBParameter("@CreatedBy", DbType.String, mCPCon.AlbezoUserId))
                ' This goes through executeNonQuery, which does not apply validateSQL. The
                ' affected-row count is not used.
                executeNonQuery(sSql, al)

            End If


        Catch ex As Exception
            clog.CopyError(ex, True)
        Finally
            If clog.HasError Then
                clog.WriteLogs(False)
            End If

            clog.Dispose()
            al = Nothing
        End Try
        Return rtnMessage
    End Function

    ''' <summary>Call stored procedure API_GetUdfCodeByDescription to get codevalue and covert udf description to id.</summary>
    ''' <param name="oXmlUdf">Output <udf> node. Nodes <cpcode> will be converted to id.</param>
    ''' <param name="oAdditionalInfo">Optional. <additionalinfo> node.</param>
    ''' <remarks>Called by ApiUDF1.save and ApiUDF2.save.</remarks>
    Friend Sub GetUDFCodeByDescription(ByVal oXmlUdf As XmlNode, Optional ByVal oAdditionalInfo As XmlNode = Nothing)
        If oXmlUdf IsNot Nothing AndAlso oXmlUdf.HasChildNodes Then
            Dim clog As ApiException = mCPEx.Clone
            clog.SetSource(New System.Diagnostics.StackFrame)

            Try
                clog.SetLogs(Albezo.Base.UIBase.CPLogLevelType.Method, oXmlUdf.ToString, "oXmlUdf: ")
                Dim sUdf As String = String.Empty
                Dim sClearedUdfName As String = String.Empty
                Dim oEntityNode As XmlNode = Nothing
                Dim sEntity As String
                ' A node with no parent is searched with //entity; otherwise the search looks for
                ' an entity element under a udf element. Both searches start from the root of the
                ' document the node belongs to.
                If oXmlUdf.ParentNode Is Nothing Then
                    oEntityNode = oXmlUdf.SelectSingleNode("//entity")
                Else
                    oEntityNode = oXmlUdf.SelectSingleNode("//udf/entity")
                End If

                If oEntityNode Is Nothing Then
                    clog.SetError(CPError.API_XPATH_NODE_NOT_FOUND, "Cannot find <entity> node inside <udf>.")
                End If

                sEntity = oEntityNode.InnerText

                If sEntity.Trim = String.Empty Then
                    clog.SetError(CPError.API_INVALID_ENTITY, "<entity> node does not have a value.")
                End If

                Dim dba As New DBAccess(mCPCon.ConnectionString, "SqlClient")
                Dim al As New ArrayList
                Dim dsOutput As DataSet
                Dim hsUdfIdText As New Hashtable

                al.Add(New CPDBParameter("@Udf", DbType.String, oXmlUdf.OuterXml))
                ' The login user's id, global workgroup and workgroup are passed as text, so the
                ' procedure resolves codes in that user's context.
                al.Add(New CPDBParameter("@ResourceId", DbType.String, mCPCon.LoginUser.UserId))
                al.Add(New CPDBParameter("@GlobalWorkgroupId", DbType.String, mCPCon.LoginUser.GlobalWorkgroupId))
                al.Add(New CPDBParameter("@WorkgroupId", DbType.String, mCPCon.LoginUser.WorkgroupId))

                If oAdditionalInfo IsNot Nothing Then
                    al.Add(New CPDBParameter("@AdditionalInfo", DbType.String, oAdditionalInfo.OuterXml))
                End If

                ' This call uses its own DBAccess with "SqlClient" rather than executeDataSet, so
                ' database errors reach this method's Catch.
                dsOutput = dba.ExecuteDataSet("API_GetUdfCodeByDescription", al, CommandType.StoredProcedure)

                Dim listWrongUdf As New List(Of String)

                For Each drUdf As DataRow In dsOutput.Tables(0).Rows
                    ' The lookup key is the UDF name with the entity name removed, then "|", then
                    ' the search text. For example, entity "Project", Udf "ProjectRegion" and
                    ' SearchFor "North" give "Region|North". Replace removes every occurrence of
                    ' the entity name in the UDF name.
                    sUdf = String.Format("{0}|{1}", drUdf("Udf").ToString.Replace(sEntity, String.Empty).Trim, drUdf("SearchFor").ToString.Trim)
                    ' The first row for a key stores its Code and Description. A second row with
                    ' the same key means the text is ambiguous.
                    If Not hsUdfIdText.ContainsKey(sUdf) Then
                        hsUdfIdText.Add(sUdf, New String() {drUdf("Code").ToString.Trim, drUdf("Description").ToString.Trim})
                    Else
                        ' On a duplicate, a warning is recorded, the key is marked as wrong, and
                        ' every child of the matching cpcode is set to selected "0", so no choice
                        ' is kept for that field.
                        clog.SetWarnings(CPError.API_DUPLICATE_FOUND,
                                   String.Format("Can't get internal id for [{0}] because duplicate name/userdefinedid exists in Albezo",
                                           drUdf("Udf").ToString.Trim))
                        listWrongUdf.Add(sUdf)
                        Dim udfNodeList As XmlNodeList = oXmlUdf.SelectSingleNode(String.Concat("//cpcode[@name='",
                                                                                                 drUdf("Udf").ToString.Replace(sEntity, String.Empty).Trim, "']")).ChildNodes
                        Dim oEnumerator As IEnumerator
                        oEnumerator = udfNodeList.GetEnumerator
                        While oEnumerator.MoveNext
                            Dim codeitem As XmlElement = oEnumerator.Current
                            codeitem.SetAttribute("selected", "0")
                        End While
                    End If
                Next

                ' Duplicate keys are removed only after the loop, because later rows with the same
                ' key must still be recognised as duplicates.
                For Each sStr As String In listWrongUdf
                    If hsUdfIdText.ContainsKey(sStr) Then
                        hsUdfIdText.Remove(sStr)
                    End If
                Next

                ' //codeitem selects every code item in the document, and each one builds its key
                ' the same way as the database rows, from its parent's name attribute and its own
                ' text attribute.
                Dim oUdfItemList As XmlNodeList = oXmlUdf.SelectNodes("//codeitem")
                Dim sbWarningMsg As New System.Text.StringBuilder(512)
                Dim oEnumerator2 As IEnumerator = oUdfItemList.GetEnumerator

                While oEnumerator2.MoveNext
                    Dim oUdfItem As XmlElement = oEnumerator2.Current
                    sUdf = String.Format("{0}|{1}", oUdfItem.ParentNode.Attributes("name").Value.Replace(sEntity, String.Empty).Trim,
                                           oUdfItem.Attributes("text").Value.Trim)
                    ' A resolved item gets the internal code as value and the database description
                    ' as text, replacing the text it was matched on.
                    If hsUdfIdText.ContainsKey(sUdf) Then
                        Dim sIdText() As String = CType(hsUdfIdText.Item(sUdf), String())

                        oUdfItem.SetAttribute("value", sIdText(0).ToString)
                        oUdfItem.SetAttribute("text", sIdText(1).ToString)
                    End If

                    ' A selected item that still has no value after matching is unselected. The
                    ' fieldname of its grandparent is collected for the warning.
                    If oUdfItem.Attributes("selected").Value.Equals("1") Then
                        If oUdfItem.Attributes("value") Is Nothing OrElse String.IsNullOrEmpty(oUdfItem.Attributes("value").Value) Then
                            oUdfItem.SetAttribute("selected", "0")
                            sbWarningMsg.Append(oUdfItem.ParentNode.ParentNode.Attributes("fieldname").Value)
                            sbWarningMsg.Append(", ")
                        End If
                    End If
                End While

                If sbWarningMsg.Length > 0 Then
                    ' The trailing ", " is cut off. For example, "Region, Cost, " becomes "Region,
                    ' Cost".
                    sbWarningMsg.Remove(sbWarningMsg.Length - 2, 2)
                    clog.SetWarnings(CPError.API_XPATH_NODE_NOT_FOUND,
                                   String.Format("Can't get internal id for [{0}] because name/userdefinedid doesn't exist in Albezo",
                                           sbWarningMsg.ToString))
                End If

                al = Nothing

            Catch ex As Exception
                clog.CopyError(ex)
            Finally
                ' The clone is copied into mCPEx on every call, and mCPEx's log is written, so
                ' warnings about unresolved or duplicate text reach the object-level error state.
                mCPEx.CopyError(clog)
                mCPEx.WriteLogs(False)
                clog.Dispose()
            End Try
        End If
    End Sub

#End Region
End Class
