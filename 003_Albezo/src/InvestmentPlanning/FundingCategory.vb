' Reads and writes funding categories, their entity-type links and their target-entity links in
' IP_FundingCategory and the related IP_ tables. All SQL goes through DBAccess with CPDBParameter
' lists. The parameterless methods work on the public structFundingCategory, so the caller fills
' that structure first and then calls a wrapper such as CreateFundingCategory or
' UpdateFundingCategory. The insert, update and delete paths pass one DBAccess instance down into
' their helpers, so cascades and entity saves all run before a single CommitTran or RollbackTran.
' Lookups create their own DBAccess and release it in Finally. The methods that take ids as
' arguments mostly report failure through a ByRef strError rather than by throwing.
Imports System.Data
Imports System.Text
Imports Albezo.CommonServices
Imports Albezo.CommonServices.DataAccess

Namespace InvestmentPlanning
#Region " FundingCategory "

    ''' <summary>
    ''' The class keeps no open connection between calls. Its only per-category state is
    ''' structFundingCategory, plus the three connection fields, which all methods read.
    ''' </summary>
    Public Class FundingCategory

#Region " Variables "

        ''' <summary>
        ''' Used only as the starting result of getParentCategoryIdBySubCategoryId, which returns it
        ''' when no row matches. The same GUID text also appears inline in several SQL strings.
        ''' </summary>
        Private Const nullId As String = "{00000000-0000-0000-0000-000000000000}"
        ''' <summary>
        ''' When this field is longer than one character, the argument-taking lookups pass it and
        ''' msProvider to the two-argument DBAccess constructor. Otherwise they use the default
        ''' constructor.
        ''' </summary>
        Dim msConnectionString As String = String.Empty
        Dim msProvider As String = String.Empty
        ''' <summary>
        ''' Assigning Nothing to an Integer gives 0, so every call that passes miCommandTimeout
        ''' sends the same value as the literal 0 used in the other queries.
        ''' </summary>
        Dim miCommandTimeout As Integer = Nothing

#End Region

#Region " Structure "

        ''' <summary>
        ''' Carries one category's values into the insert and update methods and back out of
        ''' GetFundCategory. The ids are held as strings and turned into GUID parameters with
        ''' Utility.GetGUID when each query is built.
        ''' </summary>
        Structure FundCategory

            Dim FundingCategoryId As String
            Dim ParentCategoryId As String
            Dim CategoryName As String
            ''' <summary>
            ''' A DateTime that was never assigned equals Nothing, which is DateTime.MinValue.
            ''' Insert and update store that value as NULL rather than as a date.
            ''' </summary>
            Dim AvailableFrom As DateTime
            Dim AvailableTo As DateTime
            Dim AllowRollUp As Boolean
            Dim AllowRollDown As Boolean
            Dim Currency As String
            Dim MandatoryEntitySelection As Boolean
            Dim MandatoryTargetSelection As Boolean
            Dim ResourceId As String
            ''' <summary>
            ''' XML text whose r elements drive SaveRelatedEntities, and likewise TargetEntities for
            ''' SaveTargetEntities. An empty string skips the save, but Nothing makes the Length
            ''' check throw.
            ''' </summary>
            Dim RelatedEntities As String
            Dim TargetEntities As String

        End Structure

#End Region

#Region "Variable Declaration "

        ''' <summary>
        ''' Every parameterless method reads this one field. Set FundingCategoryId before any of
        ''' them, and also set ResourceId before insert, update or delete, because it fills
        ''' CreatedBy or UpdatedBy.
        ''' </summary>
        Public structFundingCategory As New FundCategory()

#End Region

#Region " Constructor "

        ''' <summary>
        ''' Does no work; the connection fields keep their declared initial values and the structure
        ''' starts with all members at their defaults.
        ''' </summary>
        Public Sub New()

        End Sub

#End Region

#Region " Public Methods "

        ''' <summary>
        ''' Inserts the category described by structFundingCategory using the FundingCategoryId the
        ''' caller put there; no id is generated here. The catch only rethrows, so any database or
        ''' XML error reaches the caller after the transaction has been rolled back.
        ''' </summary>
        Public Sub CreateFundingCategory()

            Try
                InsertFundingCategory()
            Catch oExp As Exception
                Throw
            End Try

        End Sub

        ''' <summary>
        ''' Writes the structure over the existing row and cascades currency and newly set dates to
        ''' child rows. Errors are rethrown after rollback, exactly as in CreateFundingCategory.
        ''' </summary>
        Public Sub UpdateFundingCategory()

            Try
                SaveFundingCategory()
            Catch oExp As Exception
                Throw
            End Try

        End Sub

        ''' <summary>
        ''' Fills structFundingCategory from the database. Exceptions are caught and discarded, so
        ''' after a failure the structure keeps whatever values it had before the call.
        ''' </summary>
        Public Sub GetFundingCategory()

            Try
                GetFundCategory()
            Catch oExp As Exception
            End Try

        End Sub

        ''' <summary>
        ''' Any exception from the helper is caught and discarded here. That includes errors from
        ''' the helper's Try block, which has no Catch of its own.
        ''' </summary>
        Public Sub GetFundingCategoryEntities()

            Try
                GetFundCategoryEntities()
            Catch oExp As Exception
            End Try

        End Sub


        ''' <summary>
        ''' Any exception from GetFundTargetEntities is caught and discarded, as in the entity
        ''' wrapper above.
        ''' </summary>
        Public Sub GetFundingTargetEntities()

            Try
                GetFundTargetEntities()
            Catch oExp As Exception
            End Try

        End Sub

        ''' <summary>
        ''' If the helper throws, the caller gets the empty DataTable created on the next line
        ''' rather than an exception.
        ''' </summary>
        Public Function LoadParentFundingCategoryList() As DataTable
            Dim dtParentCategoryList As New DataTable

            Try
                dtParentCategoryList = GetParentFundingCategoryList()
            Catch oExp As Exception
            End Try

            Return dtParentCategoryList

        End Function

        ''' <summary>
        ''' If the helper throws, the caller gets the empty DataTable created on the next line
        ''' rather than an exception.
        ''' </summary>
        Public Function LoadCurrencyList() As DataTable
            Dim dtCurrencyList As New DataTable

            Try
                dtCurrencyList = GetCurrencyList()
            Catch oExp As Exception
            End Try

            Return dtCurrencyList

        End Function

        ''' <summary>
        ''' Soft-deletes the category and its children and removes their entity links in one
        ''' transaction. Errors are rethrown after rollback.
        ''' </summary>
        Public Sub DeleteFundingCategory()

            Try
                DeleteFundCategory()
            Catch oExp As Exception
                Throw
            End Try

        End Sub

        ''' <summary>
        ''' Returns True when any of the fifteen source-link tables holds an active row for this
        ''' category. Query errors reach the caller.
        ''' </summary>
        Public Function IsCategoryAssociatedWithEntity() As Boolean
            Dim bIsFund As Boolean

            Try
                bIsFund = IsCategoryAssociated()
            Catch oExp As Exception
                Throw
            End Try

            Return bIsFund

        End Function

        ''' <summary>
        ''' Errors from the check are discarded, and the method then returns False. A failure
        ''' therefore reads the same as "not associated".
        ''' </summary>
        Public Function IsSubCategoryAssociatedWithSubSource() As Boolean
            Dim bIsSourceAssociated As Boolean

            Try
                bIsSourceAssociated = IsSubCategoryAssociated()
            Catch oExp As Exception
            End Try

            Return bIsSourceAssociated

        End Function


        ''' <summary>
        ''' As with the check above, a failed query returns False instead of throwing.
        ''' </summary>
        Public Function IsCategoryAssociatedWithSubCategory() As Boolean
            Dim bIsSubCategoryAssociated As Boolean

            Try
                bIsSubCategoryAssociated = IsCategoryHasSubCategory()
            Catch oExp As Exception
            End Try

            Return bIsSubCategoryAssociated

        End Function

        ''' <summary>
        ''' Like the create, update, delete and entity-association wrappers above, this method and
        ''' the two profile lookups below let exceptions reach the caller.
        ''' </summary>
        Public Function GetCategoryDateRange() As String
            ' The result is the XML text of a one-row DataSet holding the earliest AvailableFrom
            ' and the latest AvailableTo found under this category.
            Return GetDateRangeForCategory()
        End Function


        Public Function GetCategoryForProfilePage() As DataSet
            Return GetCategoryForProfile()
        End Function

        ''' <summary>
        ''' An empty sSourceId returns an empty DataSet without touching the database. Passing
        ''' Nothing throws when the helper reads its Length.
        ''' </summary>
        Public Function GetSourceForProfilePage(ByVal sSourceId As String) As DataSet
            Return GetSourceForProfile(sSourceId)
        End Function
#End Region

#Region " Private Methods "

        ''' <summary>
        ''' Adds the category row and then its entity and target links. All statements go through
        ''' one DBAccess, and CommitTran is reached only after every one of them has succeeded.
        ''' </summary>
        Private Sub InsertFundingCategory()

            Dim sQuery As String = String.Empty
            Dim oDataAccess As DBAccess = Nothing
            Dim altransInsert As New ArrayList

            Try
                oDataAccess = New DBAccess


                ' The twelve listed columns take eleven placeholders because CreatedOn is filled
                ' by getdate(). The parameters below are added in exactly this column order.
                sQuery = "INSERT INTO IP_FundingCategory(" &
                    "FundingCategoryId, " &
                    "ParentCategoryId, " &
                    "CategoryName, " &
                    "AvailableFrom, " &
                    "AvailableTo, " &
                    "AllowRollup, " &
                    "AllowRollDown, " &
                    "EntityTypeIsMandatory, " &
                    "TargetEntityIsMandatory," &
                    "Currency, " &
                    "CreatedOn, " &
                    "CreatedBy) " &
                    "VALUES(?, ?, ?, ?, ?, ?, ?, ?, ?, ?, getdate(), ?)"

                With structFundingCategory
                    altransInsert.Add(New CPDBParameter("@FundingCategoryId", DbType.Guid, Utility.GetGUID(.FundingCategoryId)))
                    altransInsert.Add(New CPDBParameter("@ParentCategoryId", DbType.Guid, Utility.GetGUID(.ParentCategoryId)))
                    altransInsert.Add(New CPDBParameter("@CategoryName", DbType.String, .CategoryName))
                    ' IIf evaluates both branches before choosing. The comparison with Nothing
                    ' tests for DateTime.MinValue: an AvailableFrom left unassigned becomes
                    ' DBNull, while 1 March of some year is sent as that date.
                    altransInsert.Add(New CPDBParameter("@AvailableFrom", DbType.Date, IIf(.AvailableFrom = Nothing, DBNull.Value, .AvailableFrom)))
                    altransInsert.Add(New CPDBParameter("@AvailableTo", DbType.Date, IIf(.AvailableTo = Nothing, DBNull.Value, .AvailableTo)))
                    altransInsert.Add(New CPDBParameter("@AllowRollup", DbType.Boolean, .AllowRollUp))
                    altransInsert.Add(New CPDBParameter("@AllowRollDown", DbType.Boolean, .AllowRollDown))
                    altransInsert.Add(New CPDBParameter("@EntityTypeIsMandatory", DbType.Boolean, .MandatoryEntitySelection))
                    altransInsert.Add(New CPDBParameter("@TargetEntityIsMandatory", DbType.Boolean, .MandatoryTargetSelection))
                    altransInsert.Add(New CPDBParameter("@Currency", DbType.String, .Currency))
                    altransInsert.Add(New CPDBParameter("@CreatedBy", DbType.Guid, Utility.GetGUID(.ResourceId)))
                    oDataAccess.ExecuteWithTran(sQuery, altransInsert, CommandType.Text, 0)
                    altransInsert.Clear()
                    ' Both entity savers receive this same DBAccess, so their statements run
                    ' through the instance that is committed or rolled back on the following
                    ' lines.
                    SaveRelatedEntities(oDataAccess)
                    SaveTargetEntities(oDataAccess)
                    ' Reached only if the insert and both entity saves returned normally. Any
                    ' exception skips it and lands in the catch.
                    oDataAccess.CommitTran()
                End With

            Catch oExp As Exception

                oDataAccess.RollbackTran()
                ' The new exception keeps only the original message and inner exception, so
                ' callers always see a plain Exception, whatever the original type was.
                Throw New Exception(oExp.Message, oExp.InnerException)
            Finally

                If oDataAccess IsNot Nothing Then
                    ' Runs after either commit or rollback and releases the DBAccess resources in
                    ' both cases.
                    oDataAccess.ReleaseObjects()
                End If
            End Try

        End Sub


        ''' <summary>
        ''' Updates the category. It then pushes the currency to child categories and, for dates
        ''' that were previously empty, pushes those dates to child categories and to funding
        ''' sources. Finally it rewrites the entity links. Everything after the first read runs on
        ''' one DBAccess and is committed once at the end.
        ''' </summary>
        Private Sub SaveFundingCategory()

            Dim sQuery As String = String.Empty
            Dim oDataAccess As DBAccess = Nothing
            Dim altransUpdate As New ArrayList
            Dim oDbAccessDates As DBAccess = Nothing
            Dim dsAvailableDates As New DataSet
            Dim availFrom As String = String.Empty
            Dim availTo As String = String.Empty

            Try
                ' The current dates are read first, on a separate DBAccess that takes part in no
                ' transaction, because the cascade decision below needs the values from before
                ' this update.
                oDbAccessDates = New DBAccess
                sQuery = "SELECT AvailableFrom, AvailableTo FROM IP_FundingCategory with(nolock) WHERE FundingCategoryId=?"
                altransUpdate.Add(New CPDBParameter("@FundingCategoryId", DbType.Guid, Utility.GetGUID(structFundingCategory.FundingCategoryId)))
                dsAvailableDates = oDbAccessDates.ExecuteDataSet(sQuery, altransUpdate, CommandType.Text, MissingSchemaAction.Add, 0)
                If dsAvailableDates.Tables.Count > 0 AndAlso dsAvailableDates.Tables(0).Rows.Count > 0 Then
                    ' A NULL column or a missing row both leave availFrom and availTo as empty
                    ' strings. Only their emptiness is tested later; the text of the date is never
                    ' parsed.
                    availFrom = IIf(dsAvailableDates.Tables(0).Rows(0)("AvailableFrom") Is DBNull.Value, String.Empty, dsAvailableDates.Tables(0).Rows(0)("AvailableFrom").ToString())
                    availTo = IIf(dsAvailableDates.Tables(0).Rows(0)("AvailableTo") Is DBNull.Value, String.Empty, dsAvailableDates.Tables(0).Rows(0)("AvailableTo").ToString())
                End If
                ' The list is cleared so that the update parameters below start at position one.
                altransUpdate.Clear()
                ' Releasing here and setting the variable to Nothing means the Finally block only
                ' releases this instance if an error occurs before this point.
                If Not oDbAccessDates Is Nothing Then oDbAccessDates.ReleaseObjects()
                oDbAccessDates = Nothing

                oDataAccess = New DBAccess
                ' Setting Deleted=0 means a save also clears the soft-delete flag of the row.
                ' UpdatedOn comes from getdate().
                sQuery = "UPDATE IP_FundingCategory " &
                    "SET ParentCategoryId=?, " &
                        "CategoryName=?, " &
                        "AvailableFrom=?, " &
                        "AvailableTo=?, " &
                        "AllowRollup=?, " &
                        "AllowRollDown=?, " &
                        "EntityTypeIsMandatory=?, " &
                        "TargetEntityIsMandatory=?, " &
                        "Currency=?, " &
                        "UpdatedOn=getdate(), " &
                        "UpdatedBy=?, " &
                        "Deleted=0 " &
                                "WHERE FundingCategoryId=?"

                With structFundingCategory

                    altransUpdate.Add(New CPDBParameter("@ParentCategoryId", DbType.Guid, Utility.GetGUID(.ParentCategoryId)))
                    altransUpdate.Add(New CPDBParameter("@CategoryName", DbType.String, .CategoryName))
                    altransUpdate.Add(New CPDBParameter("@AvailableFrom", DbType.Date, IIf(.AvailableFrom = Nothing, DBNull.Value, .AvailableFrom)))
                    altransUpdate.Add(New CPDBParameter("@AvailableTo", DbType.Date, IIf(.AvailableTo = Nothing, DBNull.Value, .AvailableTo)))
                    altransUpdate.Add(New CPDBParameter("@AllowRollup", DbType.Boolean, .AllowRollUp))
                    altransUpdate.Add(New CPDBParameter("@AllowRollDown", DbType.Boolean, .AllowRollDown))
                    altransUpdate.Add(New CPDBParameter("@EntityTypeIsMandatory", DbType.Boolean, .MandatoryEntitySelection))
                    altransUpdate.Add(New CPDBParameter("@TargetEntityIsMandatory", DbType.Boolean, .MandatoryTargetSelection))
                    altransUpdate.Add(New CPDBParameter("@Currency", DbType.String, .Currency))
                    ' The parameter is named @CreatedBy but fills the UpdatedBy placeholder. The
                    ' placeholder order is the nine SET values, then UpdatedBy, then the WHERE id,
                    ' and this list follows that order.
                    altransUpdate.Add(New CPDBParameter("@CreatedBy", DbType.Guid, Utility.GetGUID(.ResourceId)))
                    altransUpdate.Add(New CPDBParameter("@FundingCategoryId", DbType.Guid, Utility.GetGUID(.FundingCategoryId)))
                    oDataAccess.ExecuteWithTran(sQuery, altransUpdate, CommandType.Text, 0)
                    altransUpdate.Clear()


                    ' Every non-deleted child category, meaning rows whose ParentCategoryId is
                    ' this category's id, takes the parent's currency on every save, whether or
                    ' not the currency changed.
                    sQuery = "UPDATE IP_FundingCategory SET Currency=?, UpdatedOn=getdate(), UpdatedBy=? WHERE ParentCategoryId=? AND Deleted=0x0 "

                    With structFundingCategory
                        altransUpdate.Add(New CPDBParameter("@Currency", DbType.String, .Currency))
                        altransUpdate.Add(New CPDBParameter("@CreatedBy", DbType.Guid, Utility.GetGUID(.ResourceId)))
                        altransUpdate.Add(New CPDBParameter("@ParentCategoryId", DbType.Guid, Utility.GetGUID(.FundingCategoryId)))
                        oDataAccess.ExecuteWithTran(sQuery, altransUpdate, CommandType.Text, 0)
                        altransUpdate.Clear()
                    End With

                    ' The cascade runs only when the stored AvailableFrom was NULL and the new one
                    ' is set. For example, stored NULL with a new date of 1 January sets 1 January
                    ' on child categories and sources that still have no AvailableFrom, while a
                    ' previously stored date skips the whole block.
                    If availFrom = String.Empty And structFundingCategory.AvailableFrom <> Nothing Then
                        sQuery = "UPDATE IP_FundingCategory SET AvailableFrom =?, UpdatedOn=getdate(), UpdatedBy=? WHERE ParentCategoryId=? AND Deleted=0x0 AND AvailableFrom is null "
                        With structFundingCategory
                            altransUpdate.Add(New CPDBParameter("@AvailableFrom ", DbType.Date, .AvailableFrom))
                            altransUpdate.Add(New CPDBParameter("@CreatedBy", DbType.Guid, Utility.GetGUID(.ResourceId)))
                            altransUpdate.Add(New CPDBParameter("@ParentCategoryId", DbType.Guid, Utility.GetGUID(.FundingCategoryId)))
                            ' The same three parameters (date, updater, category id) stay in the
                            ' list and are reused by the two source updates below, whose
                            ' placeholders come in the same order.
                            oDataAccess.ExecuteWithTran(sQuery, altransUpdate, CommandType.Text, 0)
                        End With
                        ' This statement updates sources whose ParentCategoryId is this category;
                        ' the next one updates sources whose FundingCategoryId is this category.
                        ' Only rows with a NULL AvailableFrom change.
                        sQuery = "UPDATE IP_FundingSource SET AvailableFrom =?, UpdatedOn=getdate(), UpdatedBy=? WHERE ParentCategoryId=? AND Deleted=0x0 AND AvailableFrom is null "
                        oDataAccess.ExecuteWithTran(sQuery, altransUpdate, CommandType.Text, 0)
                        sQuery = "UPDATE IP_FundingSource SET AvailableFrom =?, UpdatedOn=getdate(), UpdatedBy=? WHERE FundingCategoryId=? AND Deleted=0x0 AND AvailableFrom is null "
                        oDataAccess.ExecuteWithTran(sQuery, altransUpdate, CommandType.Text, 0)
                    End If
                    ' The list is cleared here so the AvailableTo block starts from an empty list
                    ' and does not append to the AvailableFrom parameters.
                    altransUpdate.Clear()
                    ' Same rule for the end date: cascade only when the stored AvailableTo was
                    ' NULL and a new one is supplied.
                    If availTo = String.Empty And structFundingCategory.AvailableTo <> Nothing Then
                        sQuery = "UPDATE IP_FundingCategory SET AvailableTo =?, UpdatedOn=getdate(), UpdatedBy=? WHERE ParentCategoryId=? AND Deleted=0x0 AND AvailableTo is null "
                        With structFundingCategory
                            altransUpdate.Add(New CPDBParameter("@AvailableTo ", DbType.Date, .AvailableTo))
                            altransUpdate.Add(New CPDBParameter("@CreatedBy", DbType.Guid, Utility.GetGUID(.ResourceId)))
                            altransUpdate.Add(New CPDBParameter("@ParentCategoryId", DbType.Guid, Utility.GetGUID(.FundingCategoryId)))
                            oDataAccess.ExecuteWithTran(sQuery, altransUpdate, CommandType.Text, 0)
                        End With
                        sQuery = "UPDATE IP_FundingSource SET AvailableTo =?, UpdatedOn=getdate(), UpdatedBy=? WHERE ParentCategoryId=? AND Deleted=0x0 AND AvailableTo is null "
                        oDataAccess.ExecuteWithTran(sQuery, altransUpdate, CommandType.Text, 0)
                        sQuery = "UPDATE IP_FundingSource SET AvailableTo =?, UpdatedOn=getdate(), UpdatedBy=? WHERE FundingCategoryId=? AND Deleted=0x0 AND AvailableTo is null "
                        oDataAccess.ExecuteWithTran(sQuery, altransUpdate, CommandType.Text, 0)
                    End If
                    altransUpdate.Clear()

                    ' Entity links are rewritten after the cascades, inside the same transaction.
                    SaveRelatedEntities(oDataAccess)
                    SaveTargetEntities(oDataAccess)

                    oDataAccess.CommitTran()
                End With
            Catch ex As Exception
                ' oDataAccess is Nothing here only if the failure happened during the date
                ' pre-read, before the transactional instance was created.
                If oDataAccess IsNot Nothing Then oDataAccess.RollbackTran()
                Throw New Exception(ex.Message, ex.InnerException)
            Finally
                ' This is Nothing on the normal path because of the early release. It is still set
                ' only when the pre-read itself failed.
                If oDbAccessDates IsNot Nothing Then
                    oDbAccessDates.ReleaseObjects()
                End If
                If oDataAccess IsNot Nothing Then
                    oDataAccess.ReleaseObjects()
                End If

            End Try

        End Sub

        ''' <summary>
        ''' Applies the entity-type XML in RelatedEntities to IP_FundingCategoryEntities, using the
        ''' caller's DBAccess so the changes join its transaction. On any failure it rolls that
        ''' transaction back and rethrows.
        ''' </summary>
        Private Sub SaveRelatedEntities(ByVal oDbAccess As DBAccess)

            Dim sQuery As String = String.Empty
            Dim sQueryReverse As String = String.Empty
            Dim xDoc As New Xml.XmlDocument
            Dim alTrans As New ArrayList

            Try
                ' An empty string means "no change" and leaves the existing links untouched.
                If structFundingCategory.RelatedEntities.Length > 0 Then

                    sQuery = "INSERT INTO IP_FundingCategoryEntities (FundingCategoryId, EntityType) VALUES (?, ?)"

                    Dim xNodeLst As Xml.XmlNodeList
                    Dim xNode As Xml.XmlNode

                    Dim settings As Xml.XmlReaderSettings = New Xml.XmlReaderSettings()
                    ' With DTD processing prohibited, any DOCTYPE in the XML makes the reader
                    ' throw. That sends the save to the catch, which rolls back.
                    settings.DtdProcessing = Xml.DtdProcessing.Prohibit

                    Using sread As IO.StringReader = New IO.StringReader(structFundingCategory.RelatedEntities)
                        Using xread As Xml.XmlReader = Xml.XmlReader.Create(sread, settings)
                            xDoc.Load(xread)
                        End Using
                    End Using

                    ' Picks up r elements at any depth. Each one is expected to carry abbr, inCat
                    ' and Used child elements.
                    xNodeLst = xDoc.SelectNodes("//r")

                    ' Without a modified element, each row is applied as a difference against what
                    ' is already stored. With one, all links are deleted and the used rows are
                    ' re-inserted.
                    If xDoc.SelectSingleNode("//modified") Is Nothing Then
                        sQueryReverse = "DELETE FROM IP_FundingCategoryEntities WHERE FundingCategoryId=? AND EntityType=?"

                        For Each xNode In xNodeLst

                            Try
                                alTrans.Add(New CPDBParameter("@FundingCategoryId", DbType.Guid, Utility.GetGUID(structFundingCategory.FundingCategoryId)))
                                alTrans.Add(New CPDBParameter("@EntityType", DbType.String, xNode.SelectSingleNode("abbr").InnerText))
                                ' inCat=0 with Used=1 inserts the link, and inCat=1 with Used=0
                                ' deletes it. For example, a row with inCat=1 and Used=1 is left
                                ' as it is. A row missing inCat or Used makes SelectSingleNode
                                ' return Nothing and throws, which rolls back the transaction.
                                If xNode.SelectSingleNode("inCat").InnerText = "0" And xNode.SelectSingleNode("Used").InnerText = "1" Then
                                    oDbAccess.ExecuteWithTran(sQuery, alTrans, CommandType.Text, 0)
                                ElseIf xNode.SelectSingleNode("inCat").InnerText = "1" And xNode.SelectSingleNode("Used").InnerText = "0" Then
                                    oDbAccess.ExecuteWithTran(sQueryReverse, alTrans, CommandType.Text, 0)
                                End If
                                ' The list is cleared after every row so that each statement sees
                                ' exactly two parameters, even for rows that ran no statement.
                                alTrans.Clear()
                            Catch oExp As Exception
                                Throw
                            End Try

                        Next
                    Else
                        ' Delete-all-then-insert: after this statement, only rows marked Used=1
                        ' exist, whatever was stored before.
                        sQueryReverse = "DELETE FROM IP_FundingCategoryEntities WHERE FundingCategoryId=?"
                        alTrans.Add(New CPDBParameter("@FundingCategoryId", DbType.Guid, Utility.GetGUID(structFundingCategory.FundingCategoryId)))

                        oDbAccess.ExecuteWithTran(sQueryReverse, alTrans, CommandType.Text, 0)
                        alTrans.Clear()

                        For Each xNode In xNodeLst

                            Try

                                If xNode.SelectSingleNode("Used").InnerText = "1" Then
                                    alTrans.Add(New CPDBParameter("@FundingCategoryId", DbType.Guid, Utility.GetGUID(structFundingCategory.FundingCategoryId)))
                                    alTrans.Add(New CPDBParameter("@EntityType", DbType.String, xNode.SelectSingleNode("abbr").InnerText))
                                    oDbAccess.ExecuteWithTran(sQuery, alTrans, CommandType.Text, 0)
                                End If
                                alTrans.Clear()
                            Catch oExp As Exception
                                Throw
                            End Try

                        Next
                    End If

                    alTrans.Clear()
                End If

            Catch oExp As Exception

                ' The rollback uses the caller's DBAccess. The caller's own catch then receives
                ' the rethrown Exception.
                oDbAccess.RollbackTran()
                Throw New Exception(oExp.Message, oExp.InnerException)
            Finally

                alTrans = Nothing

            End Try

        End Sub


        ''' <summary>
        ''' Applies the XML in TargetEntities to IP_FundingTargetEntities, keyed by category, entity
        ''' code and request flag. It follows the same diff-or-replace rule as SaveRelatedEntities,
        ''' but rows already stored also get their Mandatory and AllowOverride flags updated.
        ''' </summary>
        Private Sub SaveTargetEntities(ByVal oDbAccess As DBAccess)

            Dim sQuery As String = String.Empty
            Dim sQueryReverseUpdate As String = String.Empty
            Dim sQueryReverse As String = String.Empty
            Dim xDoc As New Xml.XmlDocument
            Dim alTrans As New ArrayList

            Try
                If structFundingCategory.TargetEntities.Length > 0 Then

                    ' Each target row is identified by the code, the EType flag (stored as
                    ' RequestEntity), and the category id.
                    sQuery = "INSERT INTO IP_FundingTargetEntities (FundingCategoryId, EntityType, Mandatory, AllowOverride, RequestEntity) VALUES (?, ?, ?, ?, ?)"

                    Dim xNodeLst As Xml.XmlNodeList
                    Dim xNode As Xml.XmlNode

                    Dim settings As Xml.XmlReaderSettings = New Xml.XmlReaderSettings()
                    settings.DtdProcessing = Xml.DtdProcessing.Prohibit

                    Using xread As IO.StringReader = New IO.StringReader(structFundingCategory.TargetEntities)
                        Using reader As Xml.XmlReader = Xml.XmlReader.Create(xread, settings)
                            xDoc.Load(reader)
                        End Using
                    End Using

                    xNodeLst = xDoc.SelectNodes("//r")

                    If xDoc.SelectSingleNode("//modified") Is Nothing Then
                        ' Both the update and the delete match on all three key columns, so the
                        ' same code with a different EType is a separate row.
                        sQueryReverseUpdate = "UPDATE IP_FundingTargetEntities SET Mandatory=?, AllowOverride=? WHERE FundingCategoryId=? AND EntityType=? AND RequestEntity=?"
                        sQueryReverse = "DELETE FROM IP_FundingTargetEntities WHERE FundingCategoryId=? AND EntityType=? AND RequestEntity=?"

                        For Each xNode In xNodeLst

                            Try

                                ' inCat=0 with Used=1 inserts. inCat=1 with Used=1 updates the
                                ' flags, and inCat=1 with Used=0 deletes. For example, inCat=0
                                ' with Used=0 does nothing.
                                If xNode.SelectSingleNode("inCat").InnerText = "0" And xNode.SelectSingleNode("Used").InnerText = "1" Then
                                    alTrans.Add(New CPDBParameter("@FundingCategoryId", DbType.Guid, Utility.GetGUID(structFundingCategory.FundingCategoryId)))
                                    alTrans.Add(New CPDBParameter("@EntityType", DbType.String, xNode.SelectSingleNode("code").InnerText))
                                    ' CBool on element text accepts "True"/"False" and numeric
                                    ' text such as "1" or "0". Other text throws
                                    ' InvalidCastException, which rolls back the whole save.
                                    alTrans.Add(New CPDBParameter("@Mandatory", DbType.Boolean, CBool(xNode.SelectSingleNode("Mandatory").InnerText)))
                                    ' AllowOverride is optional in the XML; a row without it is
                                    ' stored with AllowOverride False.
                                    If xNode.SelectSingleNode("AllowOverride") Is Nothing Then
                                        alTrans.Add(New CPDBParameter("@AllowOverride", DbType.Boolean, False))
                                    Else
                                        alTrans.Add(New CPDBParameter("@AllowOverride", DbType.Boolean, CBool(xNode.SelectSingleNode("AllowOverride").InnerText)))
                                    End If
                                    alTrans.Add(New CPDBParameter("@RequestEntity", DbType.Boolean, CBool(xNode.SelectSingleNode("EType").InnerText)))
                                    oDbAccess.ExecuteWithTran(sQuery, alTrans, CommandType.Text, 0)
                                ElseIf xNode.SelectSingleNode("inCat").InnerText = "1" Then
                                    If xNode.SelectSingleNode("Used").InnerText = "1" Then
                                        ' Parameters are added in the UPDATE's placeholder order:
                                        ' first the two SET values, then category id, code and
                                        ' request flag for the WHERE.
                                        alTrans.Add(New CPDBParameter("@Mandatory", DbType.Boolean, CBool(xNode.SelectSingleNode("Mandatory").InnerText)))
                                        If xNode.SelectSingleNode("AllowOverride") Is Nothing Then
                                            alTrans.Add(New CPDBParameter("@AllowOverride", DbType.Boolean, False))
                                        Else
                                            alTrans.Add(New CPDBParameter("@AllowOverride", DbType.Boolean, CBool(xNode.SelectSingleNode("AllowOverride").InnerText)))
                                        End If
                                        alTrans.Add(New CPDBParameter("@FundingCategoryId", DbType.Guid, Utility.GetGUID(structFundingCategory.FundingCategoryId)))
                                        alTrans.Add(New CPDBParameter("@EntityType", DbType.String, xNode.SelectSingleNode("code").InnerText))
                                        alTrans.Add(New CPDBParameter("@RequestEntity", DbType.Boolean, CBool(xNode.SelectSingleNode("EType").InnerText)))
                                        oDbAccess.ExecuteWithTran(sQueryReverseUpdate, alTrans, CommandType.Text, 0)
                                    Else
                                        alTrans.Add(New CPDBParameter("@FundingCategoryId", DbType.Guid, Utility.GetGUID(structFundingCategory.FundingCategoryId)))
                                        alTrans.Add(New CPDBParameter("@EntityType", DbType.String, xNode.SelectSingleNode("code").InnerText))
                                        alTrans.Add(New CPDBParameter("@RequestEntity", DbType.Boolean, CBool(xNode.SelectSingleNode("EType").InnerText)))
                                        oDbAccess.ExecuteWithTran(sQueryReverse, alTrans, CommandType.Text, 0)
                                    End If
                                End If
                                alTrans.Clear()
                            Catch oExp As Exception
                                Throw
                            End Try

                        Next
                    Else
                        ' In replace mode every target link of the category is removed first, and
                        ' only rows with Used=1 are inserted back.
                        sQueryReverse = "DELETE FROM IP_FundingTargetEntities WHERE FundingCategoryId=?"

                        alTrans.Add(New CPDBParameter("@FundingCategoryId", DbType.Guid, Utility.GetGUID(structFundingCategory.FundingCategoryId)))
                        oDbAccess.ExecuteWithTran(sQueryReverse, alTrans, CommandType.Text, 0)
                        alTrans.Clear()


                        For Each xNode In xNodeLst

                            Try

                                If xNode.SelectSingleNode("Used").InnerText = "1" Then

                                    alTrans.Add(New CPDBParameter("@FundingCategoryId", DbType.Guid, Utility.GetGUID(structFundingCategory.FundingCategoryId)))
                                    alTrans.Add(New CPDBParameter("@EntityType", DbType.String, xNode.SelectSingleNode("code").InnerText))
                                    alTrans.Add(New CPDBParameter("@Mandatory", DbType.Boolean, CBool(xNode.SelectSingleNode("Mandatory").InnerText)))
                                    If xNode.SelectSingleNode("AllowOverride") Is Nothing Then
                                        alTrans.Add(New CPDBParameter("@AllowOverride", DbType.Boolean, False))
                                    Else
                                        alTrans.Add(New CPDBParameter("@AllowOverride", DbType.Boolean, CBool(xNode.SelectSingleNode("AllowOverride").InnerText)))
                                    End If
                                    alTrans.Add(New CPDBParameter("@RequestEntity", DbType.Boolean, CBool(xNode.SelectSingleNode("EType").InnerText)))
                                    oDbAccess.ExecuteWithTran(sQuery, alTrans, CommandType.Text, 0)
                                End If
                                alTrans.Clear()
                            Catch oExp As Exception
                                Throw
                            End Try

                        Next
                    End If

                    alTrans.Clear()
                End If

            Catch oExp As Exception

                ' The rollback uses the caller's DBAccess, as in SaveRelatedEntities.
                oDbAccess.RollbackTran()
                Throw New Exception(oExp.Message, oExp.InnerException)
            Finally

                alTrans = Nothing

            End Try

        End Sub

        ''' <summary>
        ''' Loads one non-deleted category row into structFundingCategory. The id and currency
        ''' fields come from the structure's existing FundingCategoryId, and ResourceId and the XML
        ''' fields are not touched.
        ''' </summary>
        Private Sub GetFundCategory()

            Dim sQuery As String = String.Empty
            Dim dr As IDataReader = Nothing
            Dim oDataAccess As DBAccess = New DBAccess
            Dim alTrans As New ArrayList

            Try

                ' An empty id skips the query and leaves the structure as it is. Nothing throws on
                ' Length.
                If structFundingCategory.FundingCategoryId.Length > 0 Then

                    sQuery = "SELECT ParentCategoryId, " &
                             "CategoryName, " &
                             "AvailableFrom, " &
                             "AvailableTo, " &
                             "AllowRollup, " &
                             "AllowRollDown, " &
                             "EntityTypeIsMandatory, " &
                             "TargetEntityIsMandatory, " &
                             "Currency " &
                             "From IP_FundingCategory  WITH (NOLOCK) " &
                             "WHERE FundingCategoryId=? AND Deleted=0x0"

                    alTrans.Add(New CPDBParameter("@FundingCategoryId", DbType.Guid, Utility.GetGUID(structFundingCategory.FundingCategoryId)))
                    ' CloseConnection ties the connection's lifetime to the reader, which is
                    ' closed in Finally.
                    dr = oDataAccess.ExecuteReader(sQuery, alTrans, CommandType.Text, CommandBehavior.CloseConnection, 0)
                    alTrans.Clear()

                    ' No matching row, such as a soft-deleted or unknown id, leaves every field
                    ' unchanged.
                    If dr.Read Then
                        With structFundingCategory

                            .ParentCategoryId = dr("ParentCategoryId").ToString()
                            .CategoryName = dr("CategoryName")
                            ' Ordinals 2 and 3 are AvailableFrom and AvailableTo in the SELECT
                            ' list above. A NULL date leaves the field with its previous value
                            ' instead of resetting it to Nothing.
                            If Not dr.IsDBNull(2) Then
                                .AvailableFrom = dr.GetDateTime(2)
                            End If

                            If Not dr.IsDBNull(3) Then
                                .AvailableTo = dr.GetDateTime(3)
                            End If

                            ' These assignments rely on implicit conversion from the reader's
                            ' Object values and expect non-NULL columns.
                            .AllowRollUp = dr("AllowRollup")
                            .AllowRollDown = dr("AllowRollDown")
                            .MandatoryEntitySelection = dr("EntityTypeIsMandatory")
                            .MandatoryTargetSelection = dr("TargetEntityIsMandatory")
                            .Currency = dr("Currency")
                        End With
                    End If

                End If

            Catch oExp As Exception
                Throw New Exception(oExp.Message, oExp.InnerException)
            Finally

                ' Closing before Dispose also closes the connection, because the reader was opened
                ' with CommandBehavior.CloseConnection.
                If Not dr Is Nothing Then

                    If Not dr.IsClosed Then dr.Close()

                    dr.Dispose()
                    dr = Nothing

                End If

                If oDataAccess IsNot Nothing Then
                    oDataAccess.ReleaseObjects()
                    oDataAccess = Nothing
                End If

            End Try

        End Sub

        ''' <summary>
        ''' Returns the profile data for the category: its own columns, the parent's name, dates and
        ''' flags under Parent-prefixed aliases, the currency description, and creator and updater
        ''' names.
        ''' </summary>
        Private Function GetCategoryForProfile() As DataSet

            Dim sQuery As String = String.Empty
            Dim dsCategoryDetail As New DataSet
            Dim oDataAccess As DBAccess = New DBAccess
            Dim alTrans As New ArrayList

            Try

                ' An empty id returns the empty DataSet created above without querying.
                If structFundingCategory.FundingCategoryId.Length > 0 Then

                    ' INNER JOINs to CurrencyDescription and to the creator's Resources row mean a
                    ' category whose currency or creator is not found returns no row. The updater
                    ' and parent use LEFT joins, so their columns are NULL when absent.
                    sQuery = "SELECT c.ParentCategoryId, pc.CategoryName as Parent, pc.AvailableFrom as ParentAvailableFrom, " &
                               "pc.AvailableTo as ParentAvailableTo, pc.AllowRollup as ParentRollup, pc.AllowRollDown as ParentRollDown, " &
                               "pc.EntityTypeIsMandatory as ParentEntityMandatory, pc.TargetEntityIsMandatory as ParentTargetMandatory, " &
                               " c.CategoryName, c.AvailableFrom, c.AvailableTo, c.AllowRollup, c.AllowRollDown, c.EntityTypeIsMandatory, c.TargetEntityIsMandatory, c.Currency, cd.Description, c.CreatedOn, c.CreatedBy,r.Name as Creator,c.UpdatedOn, c.UpdatedBy,r1.Name as Updator, r1.FullName UpdatorFullName,r.FullName CreatorFullName " &
                               " FROM IP_FundingCategory  c WITH (NOLOCK) " &
                               "INNER JOIN CurrencyDescription cd WITH (NOLOCK) ON cd.Code=c.Currency " &
                               " INNER JOIN Resources r WITH (NOLOCK) ON c.CreatedBy=r.ResourceId " &
                               " LEFT OUTER JOIN Resources r1 WITH (NOLOCK) ON c.UpdatedBy=r1.ResourceId " &
                               " LEFT OUTER JOIN IP_FundingCategory pc WITH (NOLOCK) ON pc.FundingCategoryId=c.ParentCategoryId AND pc.Deleted=0x0 " &
                               " WHERE c.FundingCategoryId=? AND c.Deleted=0x0"

                    alTrans.Add(New CPDBParameter("@FundingCategoryId", DbType.Guid, Utility.GetGUID(structFundingCategory.FundingCategoryId)))
                    dsCategoryDetail = oDataAccess.ExecuteDataSet(sQuery, alTrans, CommandType.Text, MissingSchemaAction.Add, 0)
                    alTrans.Clear()

                End If

            Catch oExp As Exception
                Throw New Exception(oExp.Message, oExp.InnerException)
            Finally

                If oDataAccess IsNot Nothing Then
                    oDataAccess.ReleaseObjects()
                    oDataAccess = Nothing
                End If

            End Try
            Return dsCategoryDetail
        End Function

        ''' <summary>
        ''' Returns one funding source's profile: names of its category, parent category and parent
        ''' source, and its owner, creator and updater. The category and parent joins include only
        ''' non-deleted rows.
        ''' </summary>
        Private Function GetSourceForProfile(ByVal sSourceId As String) As DataSet

            Dim sQuery As String = String.Empty
            Dim dsSourceDetail As New DataSet

            Dim oDataAccess As DBAccess = New DBAccess
            Dim alTrans As New ArrayList

            Try

                ' An empty id returns the empty DataSet created above; Nothing throws on Length.
                If sSourceId.Length > 0 Then

                    sQuery = "SELECT s.SourceName," &
                             "s.FundingSourceId," &
                             "s.FundingCategoryId, " &
                             "c.CategoryName as Category," &
                             "s.parentCategoryId , " &
                             "pc.CategoryName as parentCategory," &
                             " ss.SourceName as parentsource," &
                             " s.ParentSourceId," &
                             "s.AvailableFrom as AvailableFrom, " &
                             "s.AvailableTo as AvailableTo," &
                             " s.CreatedOn," &
                             " s.CreatedBy,r.Name as Creator," &
                             "s.UpdatedOn, s.UpdatedBy,r1.Name as Updator,s.description, c.Currency,s.resourceId, o.Name as owner, " &
                             "c.AllowRollDown, c.AllowRollUp, " &
                             "r1.FullName UpdatorFullName,r.FullName CreatorFullName, o.FullName ownerFullName " &
                             "FROM IP_FundingSource s  WITH (NOLOCK) " &
                             "INNER JOIN Resources r WITH (NOLOCK) ON s.CreatedBy=r.ResourceId " &
                             " LEFT OUTER JOIN IP_FundingCategory c WITH (NOLOCK) ON c.FundingCategoryId=s.FundingCategoryId AND c.Deleted=0x0 " &
                             " LEFT OUTER JOIN Resources o WITH (NOLOCK) ON s.ResourceId=o.ResourceId " &
                             " LEFT OUTER JOIN Resources r1 WITH (NOLOCK) ON s.UpdatedBy=r1.ResourceId " &
                             " LEFT OUTER JOIN IP_FundingCategory pc WITH (NOLOCK) ON s.ParentCategoryId=pc.FundingCategoryId AND pc.Deleted=0x0 " &
                             " LEFT OUTER JOIN IP_FundingSource ss WITH (NOLOCK) ON s.ParentSourceId=ss.FundingSourceId AND ss.Deleted=0x0" &
                             "WHERE s.FundingSourceId=? AND s.Deleted=0x0"

                    alTrans.Add(New CPDBParameter("@FundingSourceId", DbType.Guid, Utility.GetGUID(sSourceId)))
                    dsSourceDetail = oDataAccess.ExecuteDataSet(sQuery, alTrans, CommandType.Text, MissingSchemaAction.Add, 0)
                    alTrans.Clear()

                End If

            Catch oExp As Exception
                Throw New Exception(oExp.Message, oExp.InnerException)
            Finally

                If oDataAccess IsNot Nothing Then
                    oDataAccess.ReleaseObjects()
                    oDataAccess = Nothing
                End If

            End Try
            Return dsSourceDetail
        End Function

        Private Sub GetFundCategoryEntities()

            Dim sQuery As String = String.Empty
            Dim dr As IDataReader = Nothing
            Dim oDataAccess As DBAccess = New DBAccess
            Dim alTrans As New ArrayList

            Try

                sQuery = "SELECT EntityType From IP_FundingCategoryEntities WITH (NOLOCK) WHERE FundingCategoryId=?"

                alTrans.Add(New CPDBParameter("@FundingCategoryId", DbType.Guid, Utility.GetGUID(structFundingCategory.FundingCategoryId)))
                dr = oDataAccess.ExecuteReader(sQuery, alTrans, CommandType.Text, CommandBehavior.CloseConnection, 0)
                alTrans.Clear()

            Finally

                If Not dr Is Nothing Then

                    If Not dr.IsClosed Then dr.Close()

                    dr.Dispose()
                    dr = Nothing

                End If

                If oDataAccess IsNot Nothing Then
                    oDataAccess.ReleaseObjects()
                    oDataAccess = Nothing
                End If

            End Try

        End Sub

        Private Sub GetFundTargetEntities()

            Dim sQuery As String = String.Empty
            Dim dr As IDataReader = Nothing
            Dim oDataAccess As DBAccess = New DBAccess
            Dim alTrans As New ArrayList

            Try

                sQuery = "SELECT EntityType, Mandatory, AllowOverride From IP_FundingTargetEntities  WITH (NOLOCK) WHERE FundingCategoryId=?"

                alTrans.Add(New CPDBParameter("@FundingCategoryId", DbType.Guid, Utility.GetGUID(structFundingCategory.FundingCategoryId)))
                dr = oDataAccess.ExecuteReader(sQuery, alTrans, CommandType.Text, CommandBehavior.CloseConnection, 0)
                alTrans.Clear()

            Finally

                If Not dr Is Nothing Then

                    If Not dr.IsClosed Then dr.Close()

                    dr.Dispose()
                    dr = Nothing

                End If

                If oDataAccess IsNot Nothing Then
                    oDataAccess.ReleaseObjects()
                    oDataAccess = Nothing
                End If

            End Try

        End Sub

        ''' <summary>
        ''' Builds the list of categories that can be chosen as a parent. A category qualifies when
        ''' it has no live classification, allows roll-up or roll-down, is not deleted, and has the
        ''' fixed ParentCategoryId literal. The list is ordered by name, with a blank first row.
        ''' </summary>
        Private Function GetParentFundingCategoryList() As DataTable

            Dim ds As New DataSet
            Dim CatQuery As String = String.Empty
            Dim dt As New DataTable
            Dim dr As DataRow
            Dim oDataAccess As DBAccess = New DBAccess
            Dim alTrans As New ArrayList

            Try
                CatQuery = "SELECT c.CategoryName, c.FundingCategoryId FROM IP_FundingCategory c with (nolock) " &
                "WHERE NOT EXISTS (SELECT 1 FROM IP_FundingClassification with (nolock) WHERE c.FundingCategoryId " &
                "= FundingCategoryId AND Deleted=0x0 ) " &
                "AND (c.AllowRollUp=0x1 OR c.AllowRollDown=0x1) AND " &
                "c.Deleted=0x0 AND c.ParentCategoryId='00000000-0000-0000-0000-000000000000' "
                'Classifications are not present and allowRollup or allowRolldown is 1 and the category is not deleted

                If Not structFundingCategory.FundingCategoryId Is Nothing AndAlso Len(structFundingCategory.FundingCategoryId) > 0 Then
                    ' When the structure holds an id, that category is excluded from its own
                    ' candidate list. The condition is appended before ORDER BY so the SQL clauses
                    ' stay in order.
                    CatQuery += "AND FundingCategoryId!=? "
                    alTrans.Add(New CPDBParameter("@FundingCategoryId", DbType.Guid, Utility.GetGUID(structFundingCategory.FundingCategoryId)))
                End If

                CatQuery += "ORDER BY c.CategoryName"
                ds = oDataAccess.ExecuteDataSet(CatQuery, alTrans, CommandType.Text, MissingSchemaAction.Add, 0)
                ' AcceptChanges marks the loaded rows as unchanged, so the blank row inserted
                ' below is the only row in the Added state.
                ds.AcceptChanges()
                dt = ds.Tables(0)

                ' The inserted row has an empty name and a DBNull id and sits at index 0, ahead of
                ' the alphabetically sorted categories.
                dr = dt.NewRow()
                dr.Item(0) = ""
                dr.Item(1) = DBNull.Value
                dt.Rows.InsertAt(dr, 0)
            Catch oExp As Exception
                Throw New Exception(oExp.Message, oExp.InnerException)
            Finally

                ' Disposing the DataSet does not empty its tables, so the returned dt still holds
                ' the rows.
                If ds IsNot Nothing Then
                    ds.Dispose()
                    ds = Nothing
                End If

                If oDataAccess IsNot Nothing Then
                    oDataAccess.ReleaseObjects()
                    oDataAccess = Nothing
                End If
            End Try

            Return dt

        End Function

        ''' <summary>
        ''' Lists non-deleted currencies with their descriptions. Column 0 is the description and
        ''' column 1 the code, which is why the blank first row sets both to empty strings.
        ''' </summary>
        Private Function GetCurrencyList() As DataTable

            Dim ds As New DataSet
            Dim CatQuery As String = String.Empty
            Dim dt As New DataTable
            Dim dr As DataRow
            Dim oDataAccess As DBAccess = New DBAccess

            Try
                CatQuery = "SELECT d.Description, d.Code FROM Currency c with (nolock) " &
                           "INNER JOIN CurrencyDescription d with (nolock) on c.Code=d.Code " &
                           "WHERE c.Deleted=0x0 ORDER BY d.Description"

                ' No parameters are needed, so Nothing is passed for the parameter list.
                ds = oDataAccess.ExecuteDataSet(CatQuery, Nothing, CommandType.Text, MissingSchemaAction.Add, 0)
                ds.AcceptChanges()
                dt = ds.Tables(0)

                dr = dt.NewRow()
                dr.Item(0) = ""
                dr.Item(1) = ""
                dt.Rows.InsertAt(dr, 0)
            Catch oExp As Exception
                Throw New Exception(oExp.Message, oExp.InnerException)
            Finally

                If ds IsNot Nothing Then
                    ds.Dispose()
                    ds = Nothing
                End If

                If oDataAccess IsNot Nothing Then
                    oDataAccess.ReleaseObjects()
                    oDataAccess = Nothing
                End If
            End Try

            Return dt

        End Function

        ''' <summary>
        ''' Deletes the category in one transaction. The order is: delete its funding sources
        ''' through the stored procedure, hard-delete its entity and target links, then soft-delete
        ''' the category, its child categories and its classifications.
        ''' </summary>
        Private Sub DeleteFundCategory()

            Dim sQuery As String = String.Empty
            Dim oDataAccess As DBAccess = Nothing
            Dim altransInsert As New ArrayList

            Try
                oDataAccess = New DBAccess

                ' Sources go first, using the same DBAccess, so a failure there rolls back before
                ' any category row changes.
                DeleteSources(oDataAccess)

                ' This single id parameter serves both link-table deletes below, whose only
                ' placeholder is the category id.
                altransInsert.Add(New CPDBParameter("@FundingCategoryId", DbType.Guid, Utility.GetGUID(structFundingCategory.FundingCategoryId)))

                sQuery = "DELETE IP_FundingCategoryEntities WHERE FundingCategoryId=?"
                oDataAccess.ExecuteWithTran(sQuery, altransInsert, CommandType.Text, 0)

                sQuery = "DELETE IP_FundingTargetEntities WHERE FundingCategoryId=?"
                oDataAccess.ExecuteWithTran(sQuery, altransInsert, CommandType.Text, 0)
                altransInsert.Clear()

                ' The category itself is only flagged Deleted=1, not removed, so lookups that
                ' filter on Deleted=0 stop seeing it.
                sQuery = "UPDATE IP_FundingCategory " &
                             "SET Deleted=1, " &
                                 "UpdatedOn=getdate(), " &
                                 "UpdatedBy=? " &
                                 "WHERE FundingCategoryId=?"

                With structFundingCategory
                    altransInsert.Add(New CPDBParameter("@CreatedBy", DbType.Guid, Utility.GetGUID(.ResourceId)))
                    altransInsert.Add(New CPDBParameter("@FundingCategoryId", DbType.Guid, Utility.GetGUID(.FundingCategoryId)))
                    oDataAccess.ExecuteWithTran(sQuery, altransInsert, CommandType.Text, 0)
                End With

                ' Reuses the updater and id parameters still in the list, which match this
                ' statement's placeholder order. Non-deleted children whose ParentCategoryId is
                ' this id are flagged as well.
                sQuery = "UPDATE IP_FundingCategory " &
                             "SET Deleted=1, " &
                                 "UpdatedOn=getdate(), " &
                                 "UpdatedBy=? " &
                                 "WHERE ParentCategoryId=? AND Deleted=0x0 "
                oDataAccess.ExecuteWithTran(sQuery, altransInsert, CommandType.Text, 0)

                ' Same two parameters again; live classifications of the category are flagged
                ' deleted.
                sQuery = "UPDATE IP_FundingClassification " &
                              "SET Deleted=1, " &
                                  "UpdatedOn=getdate(), " &
                                  "UpdatedBy=? " &
                                  "WHERE FundingCategoryId=? AND Deleted=0x0 "
                oDataAccess.ExecuteWithTran(sQuery, altransInsert, CommandType.Text, 0)
                altransInsert.Clear()

                oDataAccess.CommitTran()

            Catch oExp As Exception
                oDataAccess.RollbackTran()
                Throw New Exception(oExp.Message, oExp.InnerException)
            Finally

                If oDataAccess IsNot Nothing Then
                    oDataAccess.ReleaseObjects()
                End If

            End Try
        End Sub

        ''' <summary>
        ''' Collects the source ids to remove with a separate, non-transactional DBAccess, then runs
        ''' IP_DeleteFundingSource for each id on the caller's transactional instance.
        ''' </summary>
        Private Sub DeleteSources(ByVal oDbAccess As DBAccess)

            Dim ds As New DataSet
            Dim dr As DataRow
            Dim alTrans As New ArrayList
            Dim SQuery As String = String.Empty

            Dim oDataAccess As DBAccess = New DBAccess

            Try

                SQuery = " SELECT DISTINCT FundingSourceid FROM IP_FundingSource with(nolock) WHERE FundingCategoryId=? AND Deleted=0x0 "
                alTrans.Add(New CPDBParameter("@FundingCategoryId", DbType.Guid, Utility.GetGUID(structFundingCategory.FundingCategoryId)))
                ds = oDataAccess.ExecuteDataSet(SQuery, alTrans, CommandType.Text, MissingSchemaAction.Add, 0)
                ' Falls back to sources whose ParentCategoryId is this category only when none
                ' have it as FundingCategoryId. For example, 0 direct sources and 2 sources under
                ' it as parent deletes those 2, while 1 direct source skips the fallback entirely.
                If ds.Tables(0).Rows.Count = 0 Then
                    ' The fallback query reuses the single category-id parameter already in the
                    ' list.
                    ds.Clear()
                    SQuery = " SELECT DISTINCT FundingSourceid FROM IP_FundingSource with(nolock) WHERE ParentCategoryId=? AND Deleted=0x0 "
                    ds = oDataAccess.ExecuteDataSet(SQuery, alTrans, CommandType.Text, MissingSchemaAction.Add, 0)
                End If
                For Each dr In ds.Tables(0).Rows
                    alTrans.Clear()
                    ' The list is rebuilt for each row. dr(0) is the id value as read, so no
                    ' string conversion is needed.
                    alTrans.Add(New CPDBParameter("@fundingSourceId", DbType.Guid, dr(0)))
                    alTrans.Add(New CPDBParameter("@resourceid", DbType.Guid, Utility.GetGUID(structFundingCategory.ResourceId)))
                    oDbAccess.ExecuteWithTran("IP_DeleteFundingSource", alTrans, CommandType.StoredProcedure, 0)
                Next
                alTrans.Clear()
            Catch oExp As Exception

                oDbAccess.RollbackTran()
                Throw New Exception(oExp.Message, oExp.InnerException)
            Finally

                If ds IsNot Nothing Then
                    ds.Dispose()
                    ds = Nothing
                End If

                If oDataAccess IsNot Nothing Then
                    oDataAccess.ReleaseObjects()
                    oDataAccess = Nothing
                End If
            End Try

        End Sub

        ''' <summary>
        ''' Reports whether the category is in use. The query unions fifteen link tables, and any
        ''' active link row whose FundingCategoryId or ParentFundingCategoryId is this non-deleted
        ''' category makes the result True.
        ''' </summary>
        Private Function IsCategoryAssociated() As Boolean

            Dim sQuery As String = String.Empty
            Dim dr As IDataReader = Nothing
            Dim oDataAccess As DBAccess = New DBAccess
            Dim alTrans As New ArrayList
            Dim bIsAssociated As Boolean = False

            Try

                ' The fifteen branches use distinct named parameters @FundingCategoryId1 to
                ' @FundingCategoryId15, one per branch, all carrying the same id.
                sQuery = "SELECT TOP 1 1 FROM IP_FundingCategory fc WITH (NOLOCK), IP_OppDetailSourceLink l WITH (NOLOCK) " & _
                    "WHERE (fc.FundingCategoryId = l.FundingCategoryId OR fc.FundingCategoryId = l.ParentFundingCategoryId) AND" & _
                    " fc.Deleted = 0 AND l.ActiveRecord=1 and fc.FundingCategoryId = @FundingCategoryId1 UNION SELECT TOP 1 1 FROM IP_FundingCategory" & _
                    " fc WITH (NOLOCK), IP_OppExpenseSourceLink l WITH (NOLOCK)" & _
                    " WHERE (fc.FundingCategoryId = l.FundingCategoryId OR fc.FundingCategoryId = l.ParentFundingCategoryId) AND fc.Deleted = 0 AND" & _
                   " l.ActiveRecord=1 and fc.FundingCategoryId = @FundingCategoryId2 UNION SELECT TOP 1 1 FROM IP_FundingCategory fc WITH (NOLOCK)," & _
                    " IP_OppFixedFeeSourceLink l WITH (NOLOCK)" & _
                   " WHERE (fc.FundingCategoryId = l.FundingCategoryId OR fc.FundingCategoryId = l.ParentFundingCategoryId) AND" & _
                   " fc.Deleted = 0 AND l.ActiveRecord=1 and fc.FundingCategoryId = @FundingCategoryId3 UNION SELECT TOP 1 1" & _
                   " FROM IP_FundingCategory fc WITH (NOLOCK), IP_OppServiceSourceLink l WITH (NOLOCK) WHERE (fc.FundingCategoryId = l.FundingCategoryId" & _
                    " OR fc.FundingCategoryId = l.ParentFundingCategoryId) AND fc.Deleted = 0 AND l.ActiveRecord=1 and fc.FundingCategoryId = @FundingCategoryId4" & _
                    " UNION SELECT TOP 1 1 FROM IP_FundingCategory fc WITH (NOLOCK), IP_OpportunitySourceLink l WITH (NOLOCK) WHERE (fc.FundingCategoryId = l.FundingCategoryId" & _
                    " OR fc.FundingCategoryId = l.ParentFundingCategoryId) AND fc.Deleted = 0 AND l.ActiveRecord=1 and fc.FundingCategoryId = @FundingCategoryId5" & _
                    " UNION SELECT TOP 1 1 FROM IP_FundingCategory fc WITH (NOLOCK), IP_ProjectSourceLink l WITH (NOLOCK) WHERE" & _
                    " (fc.FundingCategoryId = l.FundingCategoryId OR fc.FundingCategoryId = l.ParentFundingCategoryId) AND" & _
                    " fc.Deleted = 0 AND l.ActiveRecord=1 and fc.FundingCategoryId = @FundingCategoryId6 UNION SELECT TOP 1 1 FROM IP_FundingCategory fc WITH (NOLOCK)," & _
                    " IP_RequestDemandSourceLink l WITH (NOLOCK)" & _
                    " WHERE (fc.FundingCategoryId = l.FundingCategoryId OR fc.FundingCategoryId = l.ParentFundingCategoryId) AND" & _
                    " fc.Deleted = 0 AND l.ActiveRecord=1 and fc.FundingCategoryId = @FundingCategoryId7 UNION SELECT TOP 1 1 FROM IP_FundingCategory fc WITH (NOLOCK)," & _
                    " IP_RequestSourceLink l WITH (NOLOCK)" & _
                    " WHERE (fc.FundingCategoryId = l.FundingCategoryId OR fc.FundingCategoryId = l.ParentFundingCategoryId) AND fc.Deleted = 0 AND" & _
                    " l.ActiveRecord=1 and fc.FundingCategoryId = @FundingCategoryId8 UNION SELECT TOP 1 1 FROM IP_FundingCategory fc WITH (NOLOCK)," & _
                    " IP_TaskSourceLink l WITH (NOLOCK) WHERE (fc.FundingCategoryId = l.FundingCategoryId OR fc.FundingCategoryId = l.ParentFundingCategoryId) AND" & _
                    " fc.Deleted = 0 AND l.ActiveRecord=1 and fc.FundingCategoryId = @FundingCategoryId9 UNION SELECT TOP 1 1 FROM IP_FundingCategory" & _
                    " fc WITH (NOLOCK), IP_MaterialSourceLink l WITH (NOLOCK)" & _
                    " WHERE (fc.FundingCategoryId = l.FundingCategoryId OR fc.FundingCategoryId = l.ParentFundingCategoryId) AND fc.Deleted = 0" & _
                    " AND l.ActiveRecord=1 and fc.FundingCategoryId = @FundingCategoryId10 UNION SELECT TOP 1 1 FROM IP_FundingCategory fc WITH (NOLOCK)," & _
                    " IP_BudgetProductSourceLink l WITH (NOLOCK)" & _
                    " WHERE (fc.FundingCategoryId = l.FundingCategoryId OR fc.FundingCategoryId = l.ParentFundingCategoryId) AND" & _
                    " fc.Deleted = 0 AND l.ActiveRecord=1 and fc.FundingCategoryId = @FundingCategoryId11 UNION SELECT TOP 1 1 FROM IP_FundingCategory fc" & _
                    " WITH (NOLOCK), IP_BudgetExpenseSourceLink l WITH (NOLOCK)" & _
                    " WHERE (fc.FundingCategoryId = l.FundingCategoryId OR fc.FundingCategoryId = l.ParentFundingCategoryId) AND fc.Deleted = 0 AND" & _
                    " l.ActiveRecord=1 and fc.FundingCategoryId = @FundingCategoryId12 UNION SELECT TOP 1 1 FROM IP_FundingCategory" & _
                    " fc WITH (NOLOCK), IP_BudgetFixedFeeSourceLink l WITH (NOLOCK)" & _
                    " WHERE (fc.FundingCategoryId = l.FundingCategoryId OR fc.FundingCategoryId = l.ParentFundingCategoryId)" & _
                    " AND fc.Deleted = 0 AND l.ActiveRecord=1 and fc.FundingCategoryId = @FundingCategoryId13 UNION SELECT TOP 1 1 FROM IP_FundingCategory" & _
                    " fc WITH (NOLOCK), IP_BudgetServiceSourceLink l WITH (NOLOCK)" & _
                    " WHERE (fc.FundingCategoryId = l.FundingCategoryId OR fc.FundingCategoryId = l.ParentFundingCategoryId) AND fc.Deleted = 0 AND" & _
                    " l.ActiveRecord=1 and fc.FundingCategoryId = @FundingCategoryId14 UNION SELECT TOP 1 1 FROM IP_FundingCategory" & _
                    " fc WITH (NOLOCK), IP_BudgetSourceLink l WITH (NOLOCK)" & _
                    " WHERE (fc.FundingCategoryId = l.FundingCategoryId OR fc.FundingCategoryId = l.ParentFundingCategoryId) AND fc.Deleted = 0" & _
                    " AND l.ActiveRecord=1 and fc.FundingCategoryId = @FundingCategoryId15 "

                alTrans.Add(New CPDBParameter("@FundingCategoryId1", DbType.Guid, Utility.GetGUID(structFundingCategory.FundingCategoryId)))
                alTrans.Add(New CPDBParameter("@FundingCategoryId2", DbType.Guid, Utility.GetGUID(structFundingCategory.FundingCategoryId)))
                alTrans.Add(New CPDBParameter("@FundingCategoryId3", DbType.Guid, Utility.GetGUID(structFundingCategory.FundingCategoryId)))
                alTrans.Add(New CPDBParameter("@FundingCategoryId4", DbType.Guid, Utility.GetGUID(structFundingCategory.FundingCategoryId)))
                alTrans.Add(New CPDBParameter("@FundingCategoryId5", DbType.Guid, Utility.GetGUID(structFundingCategory.FundingCategoryId)))
                alTrans.Add(New CPDBParameter("@FundingCategoryId6", DbType.Guid, Utility.GetGUID(structFundingCategory.FundingCategoryId)))
                alTrans.Add(New CPDBParameter("@FundingCategoryId7", DbType.Guid, Utility.GetGUID(structFundingCategory.FundingCategoryId)))
                alTrans.Add(New CPDBParameter("@FundingCategoryId8", DbType.Guid, Utility.GetGUID(structFundingCategory.FundingCategoryId)))
                alTrans.Add(New CPDBParameter("@FundingCategoryId9", DbType.Guid, Utility.GetGUID(structFundingCategory.FundingCategoryId)))
                alTrans.Add(New CPDBParameter("@FundingCategoryId10", DbType.Guid, Utility.GetGUID(structFundingCategory.FundingCategoryId)))
                alTrans.Add(New CPDBParameter("@FundingCategoryId11", DbType.Guid, Utility.GetGUID(structFundingCategory.FundingCategoryId)))
                alTrans.Add(New CPDBParameter("@FundingCategoryId12", DbType.Guid, Utility.GetGUID(structFundingCategory.FundingCategoryId)))
                alTrans.Add(New CPDBParameter("@FundingCategoryId13", DbType.Guid, Utility.GetGUID(structFundingCategory.FundingCategoryId)))
                alTrans.Add(New CPDBParameter("@FundingCategoryId14", DbType.Guid, Utility.GetGUID(structFundingCategory.FundingCategoryId)))
                alTrans.Add(New CPDBParameter("@FundingCategoryId15", DbType.Guid, Utility.GetGUID(structFundingCategory.FundingCategoryId)))

                dr = oDataAccess.ExecuteReader(sQuery, alTrans, CommandType.Text, CommandBehavior.CloseConnection, 0)
                alTrans.Clear()

                ' The UNION returns at most one row per branch. Reading any row at all means a
                ' link exists somewhere.
                If dr.Read Then
                    bIsAssociated = True
                End If

            Catch oExp As Exception
                Throw New Exception(oExp.Message, oExp.InnerException)
            Finally

                If Not dr Is Nothing Then

                    If Not dr.IsClosed Then dr.Close()

                    dr.Dispose()
                    dr = Nothing

                End If

                If oDataAccess IsNot Nothing Then
                    oDataAccess.ReleaseObjects()
                    oDataAccess = Nothing
                End If

            End Try

            Return bIsAssociated

        End Function

        ''' <summary>
        ''' True when a non-deleted source belongs to this category and has a ParentCategoryId other
        ''' than the fixed GUID literal in the query.
        ''' </summary>
        Private Function IsSubCategoryAssociated() As Boolean

            Dim sQuery As String = String.Empty
            Dim dr As IDataReader = Nothing
            Dim oDataAccess As DBAccess = New DBAccess
            Dim alTrans As New ArrayList
            Dim bIsAssociated As Boolean = False

            Try

                sQuery = "select top 1 FundingCategoryId from IP_FundingSource with (nolock) " & _
                "where FundingCategoryId=? AND ParentCategoryId <> '{00000000-0000-0000-0000-000000000000}' AND" & _
                " Deleted=0x0 "

                alTrans.Add(New CPDBParameter("@FundingCategoryId", DbType.Guid, Utility.GetGUID(structFundingCategory.FundingCategoryId)))

                dr = oDataAccess.ExecuteReader(sQuery, alTrans, CommandType.Text, CommandBehavior.CloseConnection, 0)
                alTrans.Clear()

                If dr.Read Then
                    bIsAssociated = True
                End If

            Catch oExp As Exception
                Throw New Exception(oExp.Message, oExp.InnerException)
            Finally

                If Not dr Is Nothing Then

                    If Not dr.IsClosed Then dr.Close()

                    dr.Dispose()
                    dr = Nothing

                End If

                If oDataAccess IsNot Nothing Then
                    oDataAccess.ReleaseObjects()
                    oDataAccess = Nothing
                End If

            End Try

            Return bIsAssociated

        End Function

        ''' <summary>
        ''' True when any non-deleted category names this category as its parent.
        ''' </summary>
        Private Function IsCategoryHasSubCategory() As Boolean

            Dim sQuery As String = String.Empty
            Dim dr As IDataReader = Nothing
            Dim oDataAccess As DBAccess = New DBAccess
            Dim alTrans As New ArrayList
            Dim bIsAssociated As Boolean = False

            Try

                sQuery = "select top 1 FundingCategoryId from IP_FundingCategory with (nolock) " & _
                "where ParentCategoryId=? AND Deleted=0x0 "

                alTrans.Add(New CPDBParameter("@FundingCategoryId", DbType.Guid, Utility.GetGUID(structFundingCategory.FundingCategoryId)))

                dr = oDataAccess.ExecuteReader(sQuery, alTrans, CommandType.Text, CommandBehavior.CloseConnection, 0)
                alTrans.Clear()

                If dr.Read Then
                    bIsAssociated = True
                End If

            Catch oExp As Exception
                Throw New Exception(oExp.Message, oExp.InnerException)
            Finally

                If Not dr Is Nothing Then

                    If Not dr.IsClosed Then dr.Close()

                    dr.Dispose()
                    dr = Nothing

                End If

                If oDataAccess IsNot Nothing Then
                    oDataAccess.ReleaseObjects()
                    oDataAccess = Nothing
                End If

            End Try

            Return bIsAssociated

        End Function

        ''' <summary>
        ''' Returns the earliest AvailableFrom and latest AvailableTo among the category's
        ''' non-deleted child categories and its non-deleted direct sources. The result is
        ''' serialized with DataSet.GetXml.
        ''' </summary>
        Private Function GetDateRangeForCategory() As String
            Dim ds As New DataSet
            Dim alTrans As New ArrayList
            Dim sQuery As String = String.Empty
            Dim oDataAccess As DBAccess = New DBAccess
            Dim sXML As String = String.Empty

            Try
                ' MIN and MAX skip NULL dates. UNION only drops duplicate date pairs, which cannot
                ' change either extreme.
                sQuery = "SELECT min(AvailableFrom) as AvailableFrom ,max(AvailableTo) as AvailableTo FROM" & _
                " (SELECT AvailableFrom, AvailableTo FROM IP_FundingCategory with (nolock)" & _
                " WHERE ParentCategoryId=? AND Deleted=0x0 " & _
                " union SELECT AvailableFrom, AvailableTo FROM IP_FundingSource with (nolock)" & _
                " WHERE FundingCategoryId=? AND Deleted=0x0) as t "
                ' The two parameters fill the two placeholders in order: children by
                ' ParentCategoryId, then sources by FundingCategoryId.
                alTrans.Add(New CPDBParameter("@FundingCategoryId1", DbType.Guid, Utility.GetGUID(structFundingCategory.FundingCategoryId)))
                alTrans.Add(New CPDBParameter("@FundingCategoryId2", DbType.Guid, Utility.GetGUID(structFundingCategory.FundingCategoryId)))

                ds = oDataAccess.ExecuteDataSet(sQuery, alTrans, CommandType.Text, MissingSchemaAction.Add, 0)
                ' The XML is taken before Finally disposes the DataSet, so the returned string
                ' stays valid.
                sXML = ds.GetXml
                alTrans.Clear()

            Catch oExp As Exception
                Throw New Exception(oExp.Message, oExp.InnerException)
            Finally

                If ds IsNot Nothing Then
                    ds.Dispose()
                    ds = Nothing
                End If

                If oDataAccess IsNot Nothing Then
                    oDataAccess.ReleaseObjects()
                    oDataAccess = Nothing
                End If

            End Try

            Return sXML

        End Function

        'Retrieve funding categories
        Public Function GetFundingCategoryList(ByVal sFundingCategoryId As String, _
                                               ByVal isParent As Boolean, _
                                               ByRef strError As String) As DataSet

            Dim oDataAccess As DBAccess = Nothing
            Dim ds As New DataSet
            Dim altrans As New ArrayList
            Dim strSQL As String = String.Empty
            ' strError is reset on entry, so an empty value afterwards means the query ran without
            ' an exception.
            strError = String.Empty

            Try

                ' A length above one selects the configured connection string and provider;
                ' otherwise the default DBAccess constructor is used.
                If msConnectionString.Length > 1 Then
                    oDataAccess = New DBAccess(msConnectionString, msProvider)
                Else
                    oDataAccess = New DBAccess
                End If

                ' Three cases. An empty id with isParent True lists roll-up or roll-down
                ' categories without live classifications. An empty or fixed-literal id with
                ' isParent False lists categories under the fixed parent literal. Any other id,
                ' such as a real GUID with either flag, lists that category's children with both
                ' roll flags off.
                If String.IsNullOrEmpty(sFundingCategoryId) And (isParent) Then
                    strSQL = "SELECT FundingCategoryId, CategoryName FROM IP_FundingCategory WITH (NOLOCK) " & _
                        "WHERE Deleted = 0 " & _
                        "AND (AllowRollup=1 or AllowRolldown=1) " & _
                        "And FundingCategoryId not in (select FundingCategoryId from IP_FundingClassification where Deleted=0) ORDER BY CategoryName"
                ElseIf (String.IsNullOrEmpty(sFundingCategoryId) Or sFundingCategoryId = "00000000-0000-0000-0000-000000000000") And (isParent = False) Then
                    strSQL = "SELECT FundingCategoryId, CategoryName FROM IP_FundingCategory WITH (NOLOCK) " & _
                        "WHERE Deleted = 0 AND ParentCategoryId='{00000000-0000-0000-0000-000000000000}' ORDER BY CategoryName"
                Else
                    strSQL = "SELECT FundingCategoryId, CategoryName FROM IP_FundingCategory WITH (NOLOCK)" & _
                      "WHERE (Deleted = 0) AND (ParentCategoryId = ?) AND (AllowRollup = 0) AND (AllowRollDown = 0)" & _
                       "ORDER BY CategoryName"
                    ' New Guid throws FormatException for text that is not a GUID. That lands in
                    ' the catch, which sets strError and returns the empty DataSet.
                    altrans.Add(New CPDBParameter("@fundingCategoryId", DbType.Guid, New Guid(sFundingCategoryId)))
                End If

                ds = oDataAccess.ExecuteDataSet(strSQL, altrans, CommandType.Text, MissingSchemaAction.Add, miCommandTimeout)

            Catch oExp As Exception
                ' Errors are not rethrown. Callers must check strError, because ds is still the
                ' empty DataSet created at the start.
                strError = "GetFundingCategoryList --> " & oExp.Message.ToString()
            Finally

                If oDataAccess IsNot Nothing Then
                    oDataAccess.ReleaseObjects()
                    oDataAccess = Nothing
                End If

                altrans = Nothing

            End Try

            Return ds

        End Function

        'Retrieve category available dates
        Public Function GetFundingCategoryAvailableDates(ByVal sFundingCategoryId As String, ByRef strError As String) As DataSet

            Dim oDataAccess As DBAccess = Nothing
            Dim altrans As New ArrayList
            ' ds starts as Nothing here, unlike in GetFundingCategoryList, so a failure returns
            ' Nothing along with the message in strError.
            Dim ds As DataSet = Nothing
            Dim strSQL As String = String.Empty
            strError = String.Empty

            Try

                If msConnectionString.Length > 1 Then
                    oDataAccess = New DBAccess(msConnectionString, msProvider)
                Else
                    oDataAccess = New DBAccess
                End If

                strSQL = "SELECT AvailableFrom, AvailableTo " & _
                    "FROM IP_FundingCategory WITH (NOLOCK) " & _
                    "WHERE (Deleted = 0) AND (FundingCategoryId = ?) "
                ' The dates are returned only for a non-deleted category, and an unknown id yields
                ' an empty table.
                altrans.Add(New CPDBParameter("@fundingCategoryId", DbType.Guid, New Guid(sFundingCategoryId)))
                ds = oDataAccess.ExecuteDataSet(strSQL, altrans, CommandType.Text, MissingSchemaAction.Add, miCommandTimeout)

            Catch oExp As Exception
                strError = "GetFundingCategoryAvailableDates --> " & oExp.Message.ToString()
            Finally

                If oDataAccess IsNot Nothing Then
                    oDataAccess.ReleaseObjects()
                    oDataAccess = Nothing
                End If

                altrans = Nothing

            End Try

            Return ds

        End Function

        'Retrieve category rollup and rolldown flags
        Public Function GetFundingCategoryRollupRolldown(ByVal sFundingCategoryId As String, ByRef strError As String) As DataSet

            Dim oDataAccess As DBAccess = Nothing
            Dim altrans As New ArrayList
            ' As in the dates lookup, a failure returns Nothing and sets strError.
            Dim ds As DataSet = Nothing
            Dim strSQL As String = String.Empty
            strError = String.Empty

            Try

                If msConnectionString.Length > 1 Then
                    oDataAccess = New DBAccess(msConnectionString, msProvider)
                Else
                    oDataAccess = New DBAccess
                End If

                strSQL = "SELECT AllowRollup, AllowRolldown " & _
                    "FROM IP_FundingCategory WITH (NOLOCK) " & _
                    "WHERE (Deleted = 0) AND (FundingCategoryId = ?) "
                altrans.Add(New CPDBParameter("@fundingCategoryId", DbType.Guid, New Guid(sFundingCategoryId)))
                ds = oDataAccess.ExecuteDataSet(strSQL, altrans, CommandType.Text, MissingSchemaAction.Add, miCommandTimeout)

            Catch oExp As Exception
                strError = "GetFundingCategoryRollupRolldown --> " & oExp.Message.ToString()
            Finally

                If oDataAccess IsNot Nothing Then
                    oDataAccess.ReleaseObjects()
                    oDataAccess = Nothing
                End If

                altrans = Nothing

            End Try

            Return ds

        End Function

        Public Function IsEntityTypeMandatory(ByVal sFundingCategoryId As String, ByRef strError As String) As DataSet

            Dim altrans As New ArrayList
            Dim ds As DataSet = Nothing
            Dim strSQL As String = String.Empty
            strError = String.Empty

            ' When Utility.IsValidId rejects the id, no query runs, and the method returns Nothing
            ' with strError still empty.
            If Utility.IsValidId(sFundingCategoryId, False) Then
                Try
                    ' Using disposes the DBAccess at End Using, so this method calls no
                    ' ReleaseObjects.
                    Using cn As New DBAccess
                        strSQL = "SELECT EntityTypeIsMandatory " & _
                            "FROM IP_FundingCategory WITH (NOLOCK) " & _
                            "WHERE (Deleted = 0) AND (FundingCategoryId = ?) "
                        altrans.Add(New CPDBParameter("@fundingCategoryId", DbType.Guid, New Guid(sFundingCategoryId)))
                        ds = cn.ExecuteDataSet(strSQL, altrans, CommandType.Text, MissingSchemaAction.Add, miCommandTimeout)
                        altrans = Nothing
                    End Using
                Catch oExp As Exception
                    strError = "GetFundingEntityTypeMandatory --> " & oExp.Message.ToString()
                Finally
                    altrans = Nothing
                End Try
            End If
            Return ds

        End Function

        'Retrieve Classifications
        Public Function GetClassifications(ByVal sFundingCategoryId As String, ByRef strError As String) As DataSet

            Dim oDataAccess As DBAccess = Nothing
            ' ds starts as an empty DataSet, so on failure the caller gets an empty set plus the
            ' message in strError.
            Dim ds As New DataSet
            Dim altrans As New ArrayList
            Dim strSQL As String = String.Empty
            strError = String.Empty

            Try

                If msConnectionString.Length > 1 Then
                    oDataAccess = New DBAccess(msConnectionString, msProvider)
                Else
                    oDataAccess = New DBAccess
                End If

                ' Lists the category's non-deleted classifications as id and name pairs.
                strSQL = "select FundingClassificationId, ClassificationName from IP_FundingClassification WITH (NOLOCK) where FundingCategoryId=? and Deleted=0"
                altrans.Add(New CPDBParameter("@fundingCategoryId", DbType.Guid, New Guid(sFundingCategoryId)))
                ds = oDataAccess.ExecuteDataSet(strSQL, altrans, CommandType.Text, MissingSchemaAction.Add, miCommandTimeout)

            Catch oExp As Exception
                strError = "GetClassifications --> " & oExp.Message.ToString()
            Finally

                If oDataAccess IsNot Nothing Then
                    oDataAccess.ReleaseObjects()
                    oDataAccess = Nothing
                End If

                altrans = Nothing

            End Try

            Return ds

        End Function

        'Retrieve classification effective dates
        Public Function GetClassificationEffectiveDate(ByVal sFundingCategoryId As String, ByRef strError As String) As DataSet

            Dim oDataAccess As DBAccess = Nothing
            Dim ds As New DataSet
            Dim altrans As New ArrayList
            Dim strSQL As String = String.Empty
            strError = String.Empty

            Try

                If msConnectionString.Length > 1 Then
                    oDataAccess = New DBAccess(msConnectionString, msProvider)
                Else
                    oDataAccess = New DBAccess
                End If

                ' Only effective dates tied to the classification itself are returned, meaning
                ' those with FundingSourceId NULL and ActiveRecord 1, in date order.
                strSQL = "select ed.EffectiveDate from IP_FundingClassification cl WITH (NOLOCK), IP_FundingSourceEffectiveDates ed where (cl.FundingClassificationId = ed.FundingClassificationId) " & _
                "and cl.FundingCategoryId=? and cl.Deleted=0 and ed.ActiveRecord=1 and ed.FundingSourceId is null order by EffectiveDate "
                altrans.Add(New CPDBParameter("@fundingCategoryId", DbType.Guid, New Guid(sFundingCategoryId)))
                ds = oDataAccess.ExecuteDataSet(strSQL, altrans, CommandType.Text, MissingSchemaAction.Add, miCommandTimeout)

            Catch oExp As Exception
                strError = "GetClassificationEffectiveDate --> " & oExp.Message.ToString()
            Finally

                If oDataAccess IsNot Nothing Then
                    oDataAccess.ReleaseObjects()
                    oDataAccess = Nothing
                End If

                altrans = Nothing

            End Try

            Return ds

        End Function

        'Check for a Classification
        Public Function HasClassification(ByVal sFundingCategoryId As String, ByRef strError As String) As Boolean

            Dim oDataAccess As DBAccess = Nothing
            Dim ds As New DataSet
            Dim altrans As New ArrayList
            Dim strSQL As String = String.Empty
            Dim bHasClassification As Boolean = False
            strError = String.Empty

            Try

                If msConnectionString.Length > 1 Then
                    oDataAccess = New DBAccess(msConnectionString, msProvider)
                Else
                    oDataAccess = New DBAccess
                End If

                strSQL = "select top 1 FundingCategoryId from IP_FundingClassification WITH (NOLOCK) where FundingCategoryId=? and Deleted=0"
                altrans.Add(New CPDBParameter("@fundingCategoryId", DbType.Guid, New Guid(sFundingCategoryId)))
                ds = oDataAccess.ExecuteDataSet(strSQL, altrans, CommandType.Text, MissingSchemaAction.Add, miCommandTimeout)

                ' A single returned row is enough; the query asks for at most one.
                If ds.Tables(0).Rows.Count > 0 Then
                    bHasClassification = True
                End If

            Catch oExp As Exception
                strError = "HasClassification --> " & oExp.Message.ToString()
            Finally

                If oDataAccess IsNot Nothing Then
                    oDataAccess.ReleaseObjects()
                    oDataAccess = Nothing
                End If

                altrans = Nothing

            End Try

            Return bHasClassification

        End Function

        ''' <summary>
        ''' Returns the allocation rows for one effective date. sType "C" (any case) reads
        ''' classification rows, and any other value reads child source rows under the given parent
        ''' source. Failures leave the empty DataSet created below.
        ''' </summary>
        Public Function GetClassificationsForDate(ByVal sFundingCategoryId As String, _
                                                  ByVal sFundingSourceEffectiveDateId As String, _
                                                  ByVal sType As String, _
                                                  Optional ByVal sSourceId As String = "") As DataSet

            Dim oDataAccess As New DBAccess
            Dim ds As New DataSet
            Dim altrans As New ArrayList
            Dim sFilterId As String = String.Empty
            Dim strSQL As String = String.Empty
            Dim sSQLFilter As String = String.Empty

            Try

                ' These two parameters come first because both queries place the effective-date id
                ' placeholder before the category id. In the "C" query the first one fills the
                ' ClassificationEffectiveDateId placeholder.
                altrans.Add(New CPDBParameter("@FundingSourceEffectiveDateId", DbType.Guid, New Guid(sFundingSourceEffectiveDateId)))
                altrans.Add(New CPDBParameter("@FundingCategoryId", DbType.Guid, New Guid(sFundingCategoryId)))

                If sType.ToUpper() = "C" Then

                    ' Percentages are stored as fractions and returned scaled: 0.125 becomes
                    ' 12.50, cast to numeric(5,2). Classification rows always report deleted as 0.
                    strSQL = "SELECT DISTINCT c.ClassificationName as name, c.FundingClassificationId as oldid, dbo.F_DropTime(d.EffectiveDate) as efdate, cast(d.percentage*100 as numeric(5,2)) as percentage, " & _
                    "d.ActiveRecord as active, 0 as deleted " & _
                    "FROM IP_FundingClassification c with(nolock) INNER JOIN IP_ClassificationEffectiveDate d with(nolock) " & _
                    "ON d.FundingClassificationId=c.FundingClassificationId AND d.ClassificationEffectiveDateId=? WHERE c.FundingCategoryId=? ORDER BY ClassificationName"
                Else
                    strSQL = "SELECT DISTINCT s.SourceName as name, s.FundingClassificationId as oldid, dbo.F_DropTime(d.EffectiveDate) as efdate, cast(d.percentage*100 as numeric(5,2)) as percentage, " & _
                            "d.ActiveRecord as active, s.Deleted as deleted " & _
                            "FROM IP_FundingSource s with(nolock) INNER JOIN IP_FundingSourceEffectiveDates d with(nolock) ON d.FundingClassificationId=s.FundingClassificationId AND s.FundingSourceId=d.FundingSourceId AND d.FundingSourceEffectiveDateId=? " & _
                            "WHERE s.ParentCategoryId=? AND s.ParentSourceId=? " & _
                            "ORDER BY SourceName"
                    ' Added last to fill the third placeholder, ParentSourceId. The default empty
                    ' sSourceId makes New Guid throw, which is caught and leaves the DataSet
                    ' empty.
                    altrans.Add(New CPDBParameter("@ParentSourceId", DbType.Guid, New Guid(sSourceId)))
                End If

                ds = oDataAccess.ExecuteDataSet(strSQL, altrans, CommandType.Text, MissingSchemaAction.Add, 0)

            Catch oExp As Exception
                Dim strError As String = "GetClassificationsForDate --> " & oExp.Message.ToString()
            Finally

                If oDataAccess IsNot Nothing Then
                    oDataAccess.ReleaseObjects()
                    oDataAccess = Nothing
                End If

                altrans = Nothing

            End Try

            Return ds

        End Function


        ''' <summary>
        ''' Returns the id of a classification in the category whose name matches sName
        ''' case-insensitively, or an empty string when there is none or when any error occurs.
        ''' </summary>
        Public Function CheckIfClassificationExists(ByVal sFundingCategoryId As String, ByVal sName As String) As String

            Dim oDataAccess As New DBAccess
            Dim ds As New DataSet
            Dim altrans As New ArrayList
            Dim strSQL As String = String.Empty
            Dim sClassificationId As String = String.Empty

            Try
                strSQL = "SELECT FundingClassificationId FROM IP_FundingClassification WHERE FundingCategoryId=? AND UPPER(ClassificationName)=?  "
                altrans.Add(New CPDBParameter("@FundingCategoryId", DbType.Guid, New Guid(sFundingCategoryId)))
                ' Trimming and uppercasing the input, and comparing against
                ' UPPER(ClassificationName), makes " budget " match "Budget".
                altrans.Add(New CPDBParameter("@Name", DbType.String, sName.Trim().ToUpper()))
                ds = oDataAccess.ExecuteDataSet(strSQL, altrans, CommandType.Text, MissingSchemaAction.Add, 0)

                If ds.Tables.Count > 0 AndAlso ds.Tables(0).Rows.Count > 0 Then
                    ' When several names match, the first returned row's id is used.
                    sClassificationId = ds.Tables(0).Rows(0)(0).ToString
                End If

            Catch
            Finally
                If oDataAccess IsNot Nothing Then
                    oDataAccess.ReleaseObjects()
                    oDataAccess = Nothing
                End If

            End Try

            Return sClassificationId

        End Function

        ''' <summary>
        ''' True when an active effective-date row under this parent category has
        ''' dbo.F_DropTime(EffectiveDate) equal to dDate.
        ''' </summary>
        Public Function CheckIfSourceEffectiveDateExists(ByVal sFundingCategoryId As String, ByVal dDate As Date) As Boolean
            Dim oDataAccess As New DBAccess
            Dim altrans As New ArrayList
            Dim strSQL As String = String.Empty
            Dim dr As IDataReader
            Dim bEffectiveDateExists As Boolean = False

            Try
                strSQL = "SELECT top 1 * FROM IP_FundingSourceEffectiveDates  with(nolock) WHERE ParentCategoryid=? and ActiveRecord=0x1 and dbo.F_DropTime(EffectiveDate)=? "
                altrans.Add(New CPDBParameter("@FundingCategoryId", DbType.Guid, New Guid(sFundingCategoryId)))
                altrans.Add(New CPDBParameter("@EffectiveDate", DbType.Date, dDate))
                dr = oDataAccess.ExecuteReader(strSQL, altrans, CommandType.Text, CommandBehavior.CloseConnection, 0)
                If dr.Read Then
                    bEffectiveDateExists = True
                End If

            Catch ex As Exception
                ' The new exception carries the method name and the message but no inner
                ' exception.
                Throw New Exception("CheckIfSourceEffectiveDateExists -- " & ex.Message)
            Finally
                If oDataAccess IsNot Nothing Then
                    oDataAccess.ReleaseObjects()
                    oDataAccess = Nothing
                End If
                altrans = Nothing
            End Try

            Return bEffectiveDateExists
        End Function

        'Retrieve Entities
        Public Function GetRelatedEntities(ByVal sFundingCategoryId As String, _
                                           ByVal sParentCategoryId As String, _
                                           ByVal sLang As String, _
                                           ByVal bITD As Boolean) As DataSet

            ' Lists every row of dbo.FT_IPEntitySQL with three flags. Used is 1 when the category
            ' links the abbreviation in IP_FundingCategoryEntities, the table SaveRelatedEntities
            ' writes. SourceUsed is 1 when one of its non-deleted sources uses it. ParentUsed is 1
            ' when the parent category links it.
            Dim oDataAccess As New DBAccess
            Dim ds As New DataSet
            Dim altrans As New ArrayList
            Dim strSQL As New StringBuilder
            Dim sQueryInner As String = String.Empty
            Dim sQueryOuter As String = String.Empty

            Try

                strSQL.Append("SELECT v.EntityName as EntityType, ")
                strSQL.Append(" case when ")
                ' The id's length is written into the SQL as a number. An empty id gives "case
                ' when 0 = 0 then 0", forcing Used to 0, while a GUID string gives a non-zero
                ' length, so the EXISTS test decides.
                strSQL.Append(sFundingCategoryId.Length)
                strSQL.Append(" = 0 then 0 ")
                strSQL.Append("when exists( select 1 from IP_FundingCategoryEntities e where v.Abbreviation=e.EntityType ")

                ' The filter and its parameter are added only for a non-empty id. Without them the
                ' EXISTS has no category filter, but the CASE never reaches it.
                If sFundingCategoryId.Length > 0 Then
                    strSQL.Append(" and e.FundingCategoryId=? ")
                    altrans.Add(New CPDBParameter("@FundingCategoryId", DbType.Guid, New Guid(sFundingCategoryId)))
                End If

                strSQL.Append(" ) then 1 else 0 end as Used, ")
                strSQL.Append(" case when ")
                strSQL.Append(sFundingCategoryId.Length)
                strSQL.Append(" = 0 then 0 ")
                strSQL.Append("when exists( select 1 from IP_FundingSource s where v.Abbreviation=s.EntityType ")

                If sFundingCategoryId.Length > 0 Then
                    strSQL.Append(" and s.FundingCategoryId=? and s.deleted=0x0 ")
                    altrans.Add(New CPDBParameter("@FundingCategoryId2", DbType.Guid, New Guid(sFundingCategoryId)))
                End If

                strSQL.Append(" ) then 1 else 0 end as SourceUsed, ")

                strSQL.Append(" case when ")
                strSQL.Append(sParentCategoryId.Length)
                strSQL.Append(" = 0 then 0 ")
                strSQL.Append("when exists( select 1 from IP_FundingCategoryEntities e where v.Abbreviation=e.EntityType ")

                If sParentCategoryId.Length > 0 Then
                    strSQL.Append(" and e.FundingCategoryId=? ")
                    altrans.Add(New CPDBParameter("@ParentCategoryId", DbType.Guid, New Guid(sParentCategoryId)))
                End If

                strSQL.Append(" ) then 1 else 0 end as ParentUsed, ")

                strSQL.Append(" v.Abbreviation as abbr ")
                ' The parameters are added in placeholder order: category, category again, parent,
                ' then the two function arguments. Lang and ITD go last because their placeholders
                ' close the statement.
                strSQL.Append("FROM dbo.FT_IPEntitySQL(?,?) v ORDER BY v.EntityName")
                altrans.Add(New CPDBParameter("@Lang", DbType.String, sLang))
                altrans.Add(New CPDBParameter("@ITD", DbType.Boolean, bITD))

                ds = oDataAccess.ExecuteDataSet(strSQL.ToString(), altrans, CommandType.Text, MissingSchemaAction.Add, 0)

            Catch oExp As Exception
                Dim strError As String = "GetRelatedEntities --> " & oExp.Message.ToString()
            Finally

                If oDataAccess IsNot Nothing Then
                    oDataAccess.ReleaseObjects()
                    oDataAccess = Nothing
                End If

                altrans = Nothing

            End Try

            Return ds

        End Function

        'Get Target Entities
        Public Function GetTargetEntities(ByVal sFundingCategoryId As String, ByVal sLangId As String, _
                                           ByVal byITDFlag As Byte, ByVal sParentCategoryId As String) As DataSet

            ' Builds the target-entity list from a fixed union of codes: BGT (type 0), OPP (type
            ' 1), PRJ (type 2), and one row per requesttype code (type 3, RequestEntity 1).
            ' Mandatory, AllowOverride, Used and ParentUsed are taken from
            ' IP_FundingTargetEntities.
            Dim oDataAccess As New DBAccess
            Dim ds As New DataSet
            Dim altrans As New ArrayList
            Dim strSQL As New StringBuilder
            Dim sQueryInner As String = String.Empty
            Dim sQueryOuter As String = String.Empty

            Try
                strSQL.Append("select distinct Entities.EntityType,Entities.code, ")

                ' With an empty id the length literal is 0, so Mandatory, AllowOverride and Used
                ' are all forced to 0.
                strSQL.Append(" case when " & sFundingCategoryId.Length & " =0 then 0 else isnull(e.Mandatory,0) end as Mandatory, ")
                strSQL.Append(" case when " & sFundingCategoryId.Length & " =0 then 0 else isnull(e.AllowOverride,0) end as AllowOverride, ")
                strSQL.Append(" case when " & sFundingCategoryId.Length & " =0 then 0 ")
                ' Used and ParentUsed are counts of matching rows, so they can exceed 1 if several
                ' rows share the code and request flag.
                strSQL.Append(" else (select count(1) from IP_FundingTargetEntities where Entities.code=EntityType and Entities.RequestEntity=RequestEntity ")

                If sFundingCategoryId.Length > 0 Then
                    strSQL.Append(" and FundingCategoryid=? ")
                    altrans.Add(New CPDBParameter("@FundingCategoryId", DbType.Guid, Utility.GetGUID(sFundingCategoryId)))
                End If
                strSQL.Append(" ) end as Used, Entities.type, ")

                strSQL.Append(" case when " & sParentCategoryId.Length & " =0 then 0 ")
                strSQL.Append(" else (select count(1) from IP_FundingTargetEntities where Entities.code=EntityType and Entities.RequestEntity=RequestEntity ")

                If sParentCategoryId.Length > 0 Then
                    strSQL.Append(" and FundingCategoryid=? ")
                    altrans.Add(New CPDBParameter("@ParentCategoryId", DbType.Guid, Utility.GetGUID(sParentCategoryId)))
                End If

                strSQL.Append(" ) end as ParentUsed ")

                ' byITDFlag is written into the SQL as a number, while the language id is a
                ' parameter. If(sLangId, String.Empty) sends an empty string when sLangId is
                ' Nothing.
                strSQL.Append("from (select 'OPP' as code, dbo.f_getPageContent('96856',?, " & byITDFlag & ")  as EntityType, 1 as type, 0 as RequestEntity ")
                altrans.Add(New CPDBParameter("@LangId1", DbType.String, If(sLangId, String.Empty)))

                strSQL.Append("union  select 'BGT' as code,  'Budget'  as EntityType, 0 as type, 0 as RequestEntity ")
                strSQL.Append("union select 'PRJ',dbo.f_getPageContent('96857',?, " & byITDFlag & ") ,2 as type, 0 as RequestEntity ")
                altrans.Add(New CPDBParameter("@LangId2", DbType.String, If(sLangId, String.Empty)))

                strSQL.Append("union select Code,dbo.f_getPageContent('96858',?, " & byITDFlag & ") + ' - ' + Description ,3 as type, 1 as RequestEntity from requesttype) as Entities ")
                altrans.Add(New CPDBParameter("@LangId3", DbType.String, If(sLangId, String.Empty)))
                ' With an id, the join is restricted to that category. Without one it joins rows
                ' of any category, but the CASE expressions above already force the flag columns
                ' to 0, and DISTINCT folds repeated rows.
                strSQL.Append("left outer join IP_FundingTargetEntities e on Entities.Code=e.EntityType and Entities.RequestEntity=e.RequestEntity ")

                If sFundingCategoryId.Length > 0 Then
                    strSQL.Append(" and FundingCategoryid=? ")
                    'changed Id from 1 to 2 because it was overwriting parentID value
                    altrans.Add(New CPDBParameter("@FundingCategoryId2", DbType.Guid, Utility.GetGUID(sFundingCategoryId)))
                End If

                ' Sorting by type puts Budget first, then OPP, then PRJ, then the request types,
                ' each group ordered by display name.
                strSQL.Append("order by Entities.type,Entities.EntityType")

                ' The six parameters match the placeholders in text order: category, parent, three
                ' language ids, then category for the join. Failures leave the empty DataSet.
                ds = oDataAccess.ExecuteDataSet(strSQL.ToString(), altrans, CommandType.Text, MissingSchemaAction.Add, 0)

            Catch oExp As Exception
                Dim strError As String = "GetTargetEntities --> " & oExp.Message.ToString()
            Finally

                If oDataAccess IsNot Nothing Then
                    oDataAccess.ReleaseObjects()
                    oDataAccess = Nothing
                End If

                altrans = Nothing

            End Try

            Return ds

        End Function


        ''' <summary>
        ''' True when any non-deleted source has this category as its FundingCategoryId.
        ''' </summary>
        Public Function IsCategoryHasSource() As Boolean

            Dim sQuery As String = String.Empty
            Dim dr As IDataReader = Nothing
            Dim oDataAccess As DBAccess = New DBAccess
            Dim alTrans As New ArrayList
            Dim bIsAssociated As Boolean = False

            Try

                sQuery = "select top 1 FundingCategoryId from IP_FundingSource with (nolock) where FundingCategoryId=? and Deleted=0x0"
                alTrans.Add(New CPDBParameter("@FundingCategoryId", DbType.Guid, Utility.GetGUID(structFundingCategory.FundingCategoryId)))

                dr = oDataAccess.ExecuteReader(sQuery, alTrans, CommandType.Text, CommandBehavior.CloseConnection, 0)
                alTrans.Clear()

                If dr.Read Then
                    bIsAssociated = True
                End If

            Catch oExp As Exception
                Throw New Exception(oExp.Message, oExp.InnerException)
            Finally

                If Not dr Is Nothing Then

                    If Not dr.IsClosed Then dr.Close()

                    dr.Dispose()
                    dr = Nothing

                End If

                If oDataAccess IsNot Nothing Then
                    oDataAccess.ReleaseObjects()
                    oDataAccess = Nothing
                End If


            End Try

            Return bIsAssociated

        End Function

        ''' <summary>
        ''' True when any non-deleted source has this category as its ParentCategoryId, as opposed
        ''' to the direct check above.
        ''' </summary>
        Public Function IsCategoryHasSubSource() As Boolean

            Dim sQuery As String = String.Empty
            Dim dr As IDataReader = Nothing
            Dim oDataAccess As DBAccess = New DBAccess
            Dim alTrans As New ArrayList
            Dim bIsAssociated As Boolean = False

            Try

                sQuery = "select top 1 FundingSourceid from IP_FundingSource with (nolock) where ParentCategoryId=? and Deleted=0x0"
                alTrans.Add(New CPDBParameter("@FundingCategoryId", DbType.Guid, Utility.GetGUID(structFundingCategory.FundingCategoryId)))

                dr = oDataAccess.ExecuteReader(sQuery, alTrans, CommandType.Text, CommandBehavior.CloseConnection, 0)
                alTrans.Clear()

                If dr.Read Then
                    bIsAssociated = True
                End If

            Catch oExp As Exception
                Throw New Exception(oExp.Message, oExp.InnerException)
            Finally

                If Not dr Is Nothing Then

                    If Not dr.IsClosed Then dr.Close()

                    dr.Dispose()
                    dr = Nothing

                End If

                If oDataAccess IsNot Nothing Then
                    oDataAccess.ReleaseObjects()
                    oDataAccess = Nothing
                End If

            End Try

            Return bIsAssociated

        End Function

        Public Function IsClassificationAssociatedwithSource(ByVal sClassificationId As String) As Boolean

            Dim sQuery As String = String.Empty
            Dim dr As IDataReader = Nothing
            Dim oDataAccess As DBAccess = New DBAccess
            Dim alTrans As New ArrayList
            Dim bIsAssociated As Boolean = False

            Try

                sQuery = "select top 1 FundingClassificationId from IP_FundingSource with (nolock) where FundingClassificationId=? and Deleted=0x0"
                alTrans.Add(New CPDBParameter("@FundingCategoryId", DbType.Guid, Utility.GetGUID(sClassificationId)))

                dr = oDataAccess.ExecuteReader(sQuery, alTrans, CommandType.Text, CommandBehavior.CloseConnection, 0)
                alTrans.Clear()

                If dr.Read Then
                    bIsAssociated = True
                End If

            Catch oExp As Exception
                Throw New Exception(oExp.Message, oExp.InnerException)
            Finally

                If Not dr Is Nothing Then

                    If Not dr.IsClosed Then dr.Close()

                    dr.Dispose()
                    dr = Nothing

                End If

                If oDataAccess IsNot Nothing Then
                    oDataAccess.ReleaseObjects()
                    oDataAccess = Nothing
                End If

            End Try

            Return bIsAssociated

        End Function

#End Region

#Region "getParentCategoryIdBySubCategoryId"
        ''' <summary>
        ''' Returns the ParentCategoryId of a non-deleted category. When no row matches it returns
        ''' nullId, and unlike the sibling lookups it both sets strError and throws on failure.
        ''' </summary>
        Public Function getParentCategoryIdBySubCategoryId(ByVal sSubCategoryId As String, ByRef strError As String) As Guid

            Dim oDataAccess As DBAccess = Nothing
            Dim ds As New DataSet
            Dim altrans As New ArrayList
            Dim strSQL As String = String.Empty
            ' This default is what the caller receives for an unknown or soft-deleted id.
            Dim sParentCategoryId As Guid = New Guid(nullId)
            strError = String.Empty

            Try

                If msConnectionString.Length > 1 Then
                    oDataAccess = New DBAccess(msConnectionString, msProvider)
                Else
                    oDataAccess = New DBAccess
                End If

                strSQL = "select top 1 ParentCategoryId from IP_FundingCategory WITH (NOLOCK) where FundingCategoryId=? and Deleted=0"
                altrans.Add(New CPDBParameter("@fundingCategoryId", DbType.Guid, New Guid(sSubCategoryId)))
                ds = oDataAccess.ExecuteDataSet(strSQL, altrans, CommandType.Text, MissingSchemaAction.Add, miCommandTimeout)

                If ds.Tables(0).Rows.Count > 0 Then
                    ' The value read is assigned to the Guid variable by implicit conversion from
                    ' the DataRow's Object.
                    sParentCategoryId = ds.Tables(0).Rows(0)("ParentCategoryId")
                End If

            Catch oExp As Exception
                ' strError is set, and the same text becomes the thrown exception's message, so
                ' callers that catch the exception can read either.
                strError = "getParentCategoryIdBySubCategoryId --> " & oExp.Message.ToString()
                Throw New Exception(strError, oExp.InnerException)

            Finally
                If oDataAccess IsNot Nothing Then
                    oDataAccess.ReleaseObjects()
                    oDataAccess = Nothing
                End If

                altrans = Nothing

            End Try

            Return sParentCategoryId

        End Function
#End Region

        ''' <summary>
        ''' Returns True when no non-deleted row exists for the id. That covers both soft-deleted
        ''' categories and ids that were never stored.
        ''' </summary>
        Public Function IsCategoryDeleted(ByVal sCategoryId As String) As Boolean
            Dim sQuery As String = String.Empty
            Dim dr As IDataReader = Nothing
            Dim oDataAccess As DBAccess = New DBAccess
            Dim alTrans As New ArrayList
            Dim bIsDeleted As Boolean = False

            Try

                sQuery = "select Top 1 FundingCategoryId from IP_FundingCategory WITH (NOLOCK) where FundingCategoryId=? and Deleted=0x0"
                ' New Guid throws for malformed text. The catch turns that into a plain Exception
                ' for the caller.
                alTrans.Add(New CPDBParameter("@FundingCategoryId", DbType.Guid, New Guid(sCategoryId)))

                dr = oDataAccess.ExecuteReader(sQuery, alTrans, CommandType.Text, CommandBehavior.CloseConnection, 0)
                alTrans.Clear()

                ' For example, a category flagged Deleted=1 returns no row and so reports True,
                ' and a live category reports False.
                If Not dr.Read Then
                    bIsDeleted = True
                End If

            Catch oExp As Exception
                Throw New Exception(oExp.Message, oExp.InnerException)
            Finally
                If Not dr Is Nothing Then

                    If Not dr.IsClosed Then dr.Close()

                    dr.Dispose()
                    dr = Nothing

                End If

                If oDataAccess IsNot Nothing Then
                    oDataAccess.ReleaseObjects()
                    oDataAccess = Nothing
                End If

            End Try

            Return bIsDeleted

        End Function

    End Class

#End Region

End Namespace
