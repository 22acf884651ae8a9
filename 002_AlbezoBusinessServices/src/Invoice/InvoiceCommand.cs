/*
 * Runs small invoice and credit-note lookups through one CSLA command class. A static factory sets
 * CommandType plus whichever input properties that lookup needs, then passes the command to
 * DataPortal.Execute. On the data-portal side, DataPortal_Execute switches on CommandType and
 * calls one private *_Execute method. That method creates a database through CPUtilities, runs
 * inline SQL or a stored procedure bound to the inputs, and writes its outcome into shared result
 * properties such as BResult, SResult, gResult, iResult and dResult, or into one of the nested
 * read-only result objects. Callers read those properties from the returned instance, so each
 * result means something only for the CommandType that produced it, and one lookup also updates
 * fixed-fee links before reading them.
 */
using System;
using Csla;
using Csla.Data;
using Microsoft.Practices.EnterpriseLibrary.Data;
using Albezo.CommonServices.BO;
using Albezo.CommonServices.BO.Data;
using Albezo.CommonServices.BO.DataTypes;
using System.Collections.Generic;
using System.Data.Common;
using System.Data;
using System.Text;
using System.Linq;

namespace Albezo.BusinessServices.Invoice
{
    /// <summary>
    /// Purpose
    /// --------
    /// The purpose of this command is to run SQL related to Invoices.
    /// 
    /// 
    /// Functionality
    /// --------------
    /// This command has a switch statement in the DataPortal_Execute
    /// that is based on CommandType. Each CommandType will fetch a result
    /// that is specific to a command that is called. 
    /// 
    /// 
    /// Tips
    /// -----
    /// 1. When using the C.P. Command Execute methods of the database, use the inherited Database database - dealing with various database connections.
    /// This function is exposed to the aspx as @Command.method
    /// </summary>
    [Serializable()]

    public class InvoiceCommand : CPCommandBase<InvoiceCommand>
    {
        /// <summary>
        /// Declare those Control Properties that should be exposed to the aspx page here
        /// </summary>
        /// 

        // input variables for query's paramaters set in ASPX page
        public static readonly PropertyInfo<InvoiceCommandType> CommandTypeProperty = RegisterProperty<InvoiceCommandType>(c => c.CommandType);
        /// <summary>
        /// Selects which private query DataPortal_Execute runs. Each static factory sets it in the
        /// same object initializer as its inputs. A command built by hand with new must set it as
        /// well: left at its default it runs the CanCreditNoteBeCreated query, because that enum
        /// member is numbered 0.
        /// </summary>
        public InvoiceCommandType CommandType
        {
            // ReadProperty and LoadProperty read and write the CSLA managed field directly,
            // without the authorization checks that GetProperty and SetProperty apply. All the
            // command's inputs and results use them and travel with the serialized command across
            // the data portal.
            get { return ReadProperty(CommandTypeProperty); }
            set { LoadProperty(CommandTypeProperty, value); }
        }
        /// <summary>
        /// Each member has exactly one case in DataPortal_Execute. Numbers start at 0 and follow
        /// declaration order, so CanCreditNoteBeDeleted is 1 and IsPreUpgradeCommittedInvoice is
        /// 24; inserting a member anywhere but the end shifts the numbers after it. A new member
        /// needs a matching case and private method, or the command comes back with every result at
        /// its default.
        /// </summary>
        public enum InvoiceCommandType
        {
            /// <summary>
            /// Numbered 0, so it is also what an unset CommandType runs. Reads InputId as an
            /// invoice id and writes BResult from F_CanCreditNoteBeCreated.
            /// </summary>
            CanCreditNoteBeCreated = 0,
            /// <summary>
            /// Matches InputId against CreditNotes.CreditNoteId and writes BResult, true only for a
            /// non-deleted credit note whose Status is 'D'.
            /// </summary>
            CanCreditNoteBeDeleted,
            /// <summary>
            /// Reads InputId as an invoice id and fills GetInvoiceDefaultsForCreditNoteResult.
            /// </summary>
            GetInvoiceDefaultsForCreditNote,
            /// <summary>
            /// Reads InputId as an invoice id and fills GetInvoiceDefaultsForPaymenInfoResult.
            /// </summary>
            GetInvoiceDefaultsForPaymentInfo,
            /// <summary>
            /// Reads InputId as an engagement id, plus the Language entry of the global context,
            /// and fills GetDefaultValuesForInvoiceResult from daInvoice_GetDefaults.
            /// </summary>
            GetDefaultValuesForInvoice,
            /// <summary>
            /// Takes no input and writes BResult from a single CPMetadata row.
            /// </summary>
            IsHiddenInvoicePostingDate,
            /// <summary>
            /// Reads the feature code from InputString, tests it for the logged-in user, and writes
            /// BResult.
            /// </summary>
            DoesUserHasFeature,
            /// <summary>
            /// Reads the office from InputId, the date from InputDate and the record type from
            /// InputString. Fills InClosedPeriodResult and sets BResult to whether a row came back.
            /// </summary>
            IsInClosedPeriod,
            /// <summary>
            /// Reads the office from InputId, the invoice being edited from InvoiceId and the
            /// candidate number from InputString. Writes BResult, true when no other invoice uses
            /// the number.
            /// </summary>
            IsDraftInvoiceNumberUnique,
            /// <summary>
            /// Reads an invoice format id from InputId and writes GetInvoiceFormatTypeResult.
            /// </summary>
            GetInvoiceFormatType,
            /// <summary>
            /// Reads a billing office id from InputId and writes BResult.
            /// </summary>
            IsInvoiceDistributionOn,
            /// <summary>
            /// Reads an invoice id from InputId and writes BResult, true only when distribution
            /// amounts add up exactly to the invoice total.
            /// </summary>
            IsInvoiceFullyDistributed,
            /// <summary>
            /// Reads a billing office id from InputId and writes SResult with the composed draft
            /// invoice number text.
            /// </summary>
            GetDraftInvoiceNumber,
            /// <summary>
            /// Reads an invoice format id from InputId and writes its ASPID to SResult.
            /// </summary>
            GetInvoiceFormatASPID,
            /// <summary>
            /// Reads a credit note id from InputId and writes its Status to SResult.
            /// </summary>
            GetCreditNoteStatus,
            /// <summary>
            /// Reads a credit note id from InputId and writes to SResult the AspId of the credit
            /// note's own format, or of its invoice's format when it has none.
            /// </summary>
            GetCreditNoteFormatASPID,
            /// <summary>
            /// Reads a credit note id from InputId and writes its engagement id to gResult, or
            /// Guid.Empty.
            /// </summary>
            GetCreditNoteEngagementId,
            /// <summary>
            /// Reads an invoice id from InputId and writes a credit note id to gResult, or
            /// Guid.Empty.
            /// </summary>
            GetCreditNoteIdByInvoiceId,
            /// <summary>
            /// Reads six inputs (engagement, location group, location, product text, date and flag)
            /// and always fills GetProductTaxScheduleInfoResult.
            /// </summary>
            GetProductTaxScheduleInfo,
            /// <summary>
            /// Reads a tax schedule id from InputId, a date from InputDate and the item-date flag
            /// from InputBoolean. Writes the percentage to dResult and the effective date number to
            /// iResult.
            /// </summary>
            GetTaxScheduleInfo,
            /// <summary>
            /// Reads InvoiceId, the engagement in InputId, the billing type in InputString, the
            /// conversion flag in InputBoolean and the currency in Input1String. Fills
            /// GetAvailableContractValuesResult when a row returns and records that in BResult.
            /// </summary>
            GetAvailableContractValues,
            /// <summary>
            /// Reads an engagement id from InputId, updates fixed-fee ids in two tables, then fills
            /// GetProjectFixedFeeLinksResult.
            /// </summary>
            GetProjectFixedFeeLinks,
            /// <summary>
            /// Reads an invoice id from InputId and writes BResult from
            /// F_IsInvoiceAllowChangeLanguage.
            /// </summary>
            IsAllowChangeLanguage,
            /// <summary>
            /// Reads an invoice id from InputId and writes BResult, true when the invoice's format
            /// page name matches one of two French pages.
            /// </summary>
            IsFrenchInvoice,
            /// <summary>
            /// Reads an invoice id from InputId and writes BResult, true when no committed-status
            /// row with XML data is found.
            /// </summary>
            IsPreUpgradeCommittedInvoice,
        }
        /// <summary>
        /// Determined by whether the current user has execute permission on this class
        /// </summary>
        /// <returns></returns>
        public new static bool CanExecuteCommand()
        {
            // Every factory checks this method first. Because it returns true unconditionally, the
            // SecurityException branch in the factories is never taken as written. The new
            // modifier hides the base class member of the same name, so only calls made through
            // InvoiceCommand reach this version.
            return true;
        }

        /// <summary>
        /// The main key for almost every lookup. Depending on CommandType it holds an invoice,
        /// credit note, engagement, billing office, invoice format or tax schedule id.
        /// IsHiddenInvoicePostingDate and DoesUserHasFeature leave it unset.
        /// GetAvailableContractValues puts the engagement here and the invoice in InvoiceId.
        /// </summary>
        public static readonly PropertyInfo<Guid> InputIdProperty = RegisterProperty<Guid>(c => c.InputId);
        /// <summary>
        ///  EngagementId, TimeId or PaymentId as input parameters for input as needed
        /// </summary>
        public Guid InputId
        {
            get { return ReadProperty(InputIdProperty); }
            set { LoadProperty(InputIdProperty, value); }
        }

        /// <summary>
        /// Holds a different value per lookup: the feature code for DoesUserHasFeature, the record
        /// type for IsInClosedPeriod (factory default "I"), the number to test for
        /// IsDraftInvoiceNumberUnique, and the billing type for GetAvailableContractValues. For
        /// GetProductTaxScheduleInfo it holds a product id as GUID text, parsed with new Guid
        /// during execution; text that is not a GUID throws FormatException.
        /// </summary>
        public static readonly PropertyInfo<string> InputStringProperty = RegisterProperty<string>(c => c.InputString);
        /// <summary>
        /// for input as needed
        /// </summary>
        public string InputString
        {
            get { return ReadProperty(InputStringProperty); }
            set { LoadProperty(InputStringProperty, value); }
        }

        public static readonly PropertyInfo<SmartDate> InputDateProperty = RegisterProperty<SmartDate>(c => c.InputDate);
        /// <summary>
        /// Date as input parameter for input as needed
        /// </summary>
        public SmartDate InputDate
        {
            get { return ReadProperty(InputDateProperty); }
            set { LoadProperty(InputDateProperty, value); }
        }

        public static readonly PropertyInfo<bool> InputBooleanProperty = RegisterProperty<bool>(c => c.InputBoolean);
        /// <summary>
        /// Boolean as input parameter for input as needed
        /// </summary>
        public bool InputBoolean
        {
            get { return ReadProperty(InputBooleanProperty); }
            set { LoadProperty(InputBooleanProperty, value); }
        }

        public static readonly PropertyInfo<Guid> InvoiceIdProperty = RegisterProperty<Guid>(c => c.InvoiceId);
        /// <summary>
        /// InvoiceId as input parameter for input as needed
        /// </summary>
        public Guid InvoiceId
        {
            get { return ReadProperty(InvoiceIdProperty); }
            set { LoadProperty(InvoiceIdProperty, value); }
        }

        public static readonly PropertyInfo<Guid> Input1IdProperty = RegisterProperty<Guid>(c => c.Input1Id);
        /// <summary>
        /// for input as needed
        /// </summary>
        public Guid Input1Id
        {
            get { return ReadProperty(Input1IdProperty); }
            set { LoadProperty(Input1IdProperty, value); }
        }

        public static readonly PropertyInfo<Guid> Input2IdProperty = RegisterProperty<Guid>(c => c.Input2Id);
        /// <summary>
        /// for input as needed
        /// </summary>
        public Guid Input2Id
        {
            get { return ReadProperty(Input2IdProperty); }
            set { LoadProperty(Input2IdProperty, value); }
        }

        public static readonly PropertyInfo<string> Input1StringProperty = RegisterProperty<string>(c => c.Input1String);
        /// <summary>
        /// for input as needed
        /// </summary>
        public string Input1String
        {
            get { return ReadProperty(Input1StringProperty); }
            set { LoadProperty(Input1StringProperty, value); }
        }

        // result variables fetched from query in Execute()
        public static readonly PropertyInfo<Guid> gResultProperty = RegisterProperty<Guid>(c => c.gResult);
        /// <summary>
        /// Guid fetched from query in Execute()
        /// </summary>
        public Guid gResult
        {
            // Written by GetCreditNoteEngagementId and GetCreditNoteIdByInvoiceId. Both set
            // Guid.Empty when no row matches, so callers test against Guid.Empty instead of null.
            get { return ReadProperty(gResultProperty); }
            set { LoadProperty(gResultProperty, value); }
        }

        /// <summary>
        /// Shared by most yes/no lookups, and what true means differs per command. For
        /// IsInClosedPeriod and GetAvailableContractValues it only says the stored procedure
        /// returned a row. For IsDraftInvoiceNumberUnique and IsPreUpgradeCommittedInvoice it is
        /// true when no row was found. For the rest it follows each lookup's own test.
        /// </summary>
        public static readonly PropertyInfo<bool> bResultProperty = RegisterProperty<bool>(c => c.BResult);
        /// <summary>
        /// Boolean fetched from query in Execute()
        /// Example: IsInClosedPeriod, DoesUserHasFeature
        /// </summary>
        public bool BResult
        {
            get { return ReadProperty(bResultProperty); }
            set { LoadProperty(bResultProperty, value); }
        }

        /// <summary>
        /// Written by GetDraftInvoiceNumber, GetInvoiceFormatASPID, GetCreditNoteFormatASPID and
        /// GetCreditNoteStatus. The last three assign it only when a row is read. With no match it
        /// keeps the value the command arrived with, which for a factory-built command is the
        /// property's default.
        /// </summary>
        public static readonly PropertyInfo<string> sResultProperty = RegisterProperty<string>(c => c.SResult);
        /// <summary>
        /// String fetched from query in Execute()
        /// Example: GetDraftInvoiceNumberResult
        /// </summary>
        public string SResult
        {
            get { return ReadProperty(sResultProperty); }
            set { LoadProperty(sResultProperty, value); }
        }

        /// <summary>
        /// Written only by GetTaxScheduleInfo, from the EffectiveDateInt column. It is 0 when the
        /// item-date flag was false or no row came back.
        /// </summary>
        public static readonly PropertyInfo<int> iResultProperty = RegisterProperty<int>(c => c.iResult);
        /// <summary>
        /// Integer fetched from query in Execute()
        /// Example: GetTaxScheduleInfo Effective date int
        /// </summary>
        public int iResult
        {
            get { return ReadProperty(iResultProperty); }
            set { LoadProperty(iResultProperty, value); }
        }

        /// <summary>
        /// Written only by GetTaxScheduleInfo, from the Percentage column, or 0 when the query
        /// yields no row.
        /// </summary>
        public static readonly PropertyInfo<decimal> dResultProperty = RegisterProperty<decimal>(c => c.dResult);
        /// <summary>
        /// decimal fetched from query in Execute()
        /// Example: GetTaxScheduleInfo Percentage
        /// </summary>
        public decimal dResult
        {
            get { return ReadProperty(dResultProperty); }
            set { LoadProperty(dResultProperty, value); }
        }

        /// <summary>
        /// Assigned only when daInvoice_GetDefaults returns a row, so it keeps its default when the
        /// engagement is unknown to the procedure.
        /// </summary>
        public static readonly PropertyInfo<GetDefaultValuesForInvoiceResultObject> GetDefaultValuesForInvoiceResultProperty = RegisterProperty<GetDefaultValuesForInvoiceResultObject>(c => c.GetDefaultValuesForInvoiceResult);
        /// <summary>
        /// A object that contains the properties of query results fetched from query in Execute()
        /// </summary>
        public GetDefaultValuesForInvoiceResultObject GetDefaultValuesForInvoiceResult
        {
            get { return ReadProperty(GetDefaultValuesForInvoiceResultProperty); }
            set { LoadProperty(GetDefaultValuesForInvoiceResultProperty, value); }
        }

        /// <summary>
        /// Assigned only when the query returns a row. Because the query inner-joins format, office
        /// and engagement and also needs an InvoiceStatus row with Code 'D', a failure of any of
        /// these leaves it unassigned.
        /// </summary>
        public static readonly PropertyInfo<GetInvoiceDefaultsForCreditNoteResultObject> GetInvoiceDefaultsForCreditNoteResultProperty = RegisterProperty<GetInvoiceDefaultsForCreditNoteResultObject>(c => c.GetInvoiceDefaultsForCreditNoteResult);
        /// <summary>
        /// A object that contains the properties of query results fetched from query in Execute()
        /// </summary>
        public GetInvoiceDefaultsForCreditNoteResultObject GetInvoiceDefaultsForCreditNoteResult
        {
            get { return ReadProperty(GetInvoiceDefaultsForCreditNoteResultProperty); }
            set { LoadProperty(GetInvoiceDefaultsForCreditNoteResultProperty, value); }
        }

        /// <summary>
        /// Assigned only when the invoice and its engagement row are both found, because the query
        /// uses an inner join.
        /// </summary>
        public static readonly PropertyInfo<GetInvoiceDefaultsForPaymenInfoResultObject> GetInvoiceDefaultsForPaymenInfoResultProperty = RegisterProperty<GetInvoiceDefaultsForPaymenInfoResultObject>(c => c.GetInvoiceDefaultsForPaymenInfoResult);
        /// <summary>
        /// A object that contains the properties of query results fetched from query in Execute()
        /// </summary>
        public GetInvoiceDefaultsForPaymenInfoResultObject GetInvoiceDefaultsForPaymenInfoResult
        {
            get { return ReadProperty(GetInvoiceDefaultsForPaymenInfoResultProperty); }
            set { LoadProperty(GetInvoiceDefaultsForPaymenInfoResultProperty, value); }
        }

        /// <summary>
        /// Written by GetInvoiceFormatType. A format that is unknown or marked deleted also
        /// produces 0, the same as a stored FormatType of 0.
        /// </summary>
        public static readonly PropertyInfo<byte> GetInvoiceFormatTypeResultProperty = RegisterProperty<byte>(c => c.GetInvoiceFormatTypeResult);
        /// <summary>
        /// bit fetched from query in Execute()
        /// </summary>
        public byte GetInvoiceFormatTypeResult
        {
            get { return ReadProperty(GetInvoiceFormatTypeResultProperty); }
            set { LoadProperty(GetInvoiceFormatTypeResultProperty, value); }
        }

        /// <summary>
        /// Its setter is private, unlike the other result setters, so only IsInClosedPeriod_Execute
        /// assigns it. It is left unassigned when the procedure returns no row, which also sets
        /// BResult false.
        /// </summary>
        public static readonly PropertyInfo<InClosedPeriodResultObject> InClosedPeriodResultProperty = RegisterProperty<InClosedPeriodResultObject>(c => c.InClosedPeriodResult);
        /// <summary>
        /// A object that contains the properties of query results fetched from query in Execute()
        /// </summary>
        public InClosedPeriodResultObject InClosedPeriodResult
        {
            get { return ReadProperty(InClosedPeriodResultProperty); }
            private set { LoadProperty(InClosedPeriodResultProperty, value); }
        }

        /// <summary>
        /// GetProductTaxScheduleInfo assigns it on both paths: a matched row gives the schedule
        /// identity, percentage and effective date number, and no match gives an empty identity
        /// with zeros.
        /// </summary>
        public static readonly PropertyInfo<GetProductTaxScheduleInfoResultObject> GetProductTaxScheduleInfoResultProperty = RegisterProperty<GetProductTaxScheduleInfoResultObject>(c => c.GetProductTaxScheduleInfoResult);
        /// <summary>
        /// A object that contains the properties of query results fetched from query in Execute()
        /// </summary>
        public GetProductTaxScheduleInfoResultObject GetProductTaxScheduleInfoResult
        {
            get { return ReadProperty(GetProductTaxScheduleInfoResultProperty); }
            set { LoadProperty(GetProductTaxScheduleInfoResultProperty, value); }
        }

        /// <summary>
        /// Assigned only when daInvoice_GetAvailableContractAmounts returns a row; BResult tells
        /// the caller whether that happened.
        /// </summary>
        public static readonly PropertyInfo<GetAvailableContractValuesResultObject> GetAvailableContractValuesResultProperty = RegisterProperty<GetAvailableContractValuesResultObject>(c => c.GetAvailableContractValuesResult);
        /// <summary>
        /// A object that contains the properties of query results fetched from query in Execute()
        /// </summary>
        public GetAvailableContractValuesResultObject GetAvailableContractValuesResult
        {
            get { return ReadProperty(GetAvailableContractValuesResultProperty); }
            set { LoadProperty(GetAvailableContractValuesResultProperty, value); }
        }
                    
        /// <summary>
        /// Assigned on every run of GetProjectFixedFeeLinks, holding an empty dictionary when the
        /// engagement has no pending links.
        /// </summary>
        public static readonly PropertyInfo<GetProjectFixedFeeLinksResultObject> GetProjectFixedFeeLinksResultProperty = RegisterProperty<GetProjectFixedFeeLinksResultObject>(c => c.GetProjectFixedFeeLinksResult);
        /// <summary>
        /// A object that contains the properties of query results fetched from query in Execute()
        /// </summary>
        public GetProjectFixedFeeLinksResultObject GetProjectFixedFeeLinksResult
        {
            get { return ReadProperty(GetProjectFixedFeeLinksResultProperty); }
            set { LoadProperty(GetProjectFixedFeeLinksResultProperty, value); }
        }
        
        /// <summary>
        /// Run Invoice Command with CommandType being passed as parameter CommandType
        /// </summary>
        /// <param name="invoiceId"> invoice to check </param>
        /// <returns>InvoiceCommand which has all return values which can be referenced from the calling .aspx page property</returns>
        /// 
        public static InvoiceCommand CanCreditNoteBeCreated(System.Guid invoiceId)
        {
            // Every factory below follows the same steps. It checks CanExecuteCommand, builds a
            // new command with CommandType and its inputs, then calls DataPortal.Execute, which
            // runs DataPortal_Execute and returns the command carrying the results. Callers must
            // read results from the returned object, because with a remote data portal it is a
            // different instance from cmd.
            if (!CanExecuteCommand())
                throw new System.Security.SecurityException("Not authorized to execute command");
            var cmd = new InvoiceCommand
            {
                CommandType = InvoiceCommandType.CanCreditNoteBeCreated,
                InputId = invoiceId
            };
            return DataPortal.Execute(cmd);
        }

        public static InvoiceCommand CanCreditNoteBeDeleted(System.Guid invoiceId)
        {
            if (!CanExecuteCommand())
                throw new System.Security.SecurityException("Not authorized to execute command");
            var cmd = new InvoiceCommand
            {
                CommandType = InvoiceCommandType.CanCreditNoteBeDeleted,
                InputId = invoiceId
            };
            return DataPortal.Execute(cmd);
        }

        /// <summary>
        /// The result arrives in GetInvoiceDefaultsForCreditNoteResult on the returned command, or
        /// is left unassigned when no row matches.
        /// </summary>
        public static InvoiceCommand GetInvoiceDefaultsForCreditNote(System.Guid invoiceId)
        {
            if (!CanExecuteCommand())
                throw new System.Security.SecurityException("Not authorized to execute command");
            var cmd = new InvoiceCommand
            {
                CommandType = InvoiceCommandType.GetInvoiceDefaultsForCreditNote,
                InputId = invoiceId
            };
            return DataPortal.Execute(cmd);
        }

        /// <summary>
        /// The result arrives in GetInvoiceDefaultsForPaymenInfoResult on the returned command.
        /// </summary>
        public static InvoiceCommand GetInvoiceDefaultsForPaymentInfo(System.Guid invoiceId)
        {
            if (!CanExecuteCommand())
                throw new System.Security.SecurityException("Not authorized to execute command");
            var cmd = new InvoiceCommand
            {
                CommandType = InvoiceCommandType.GetInvoiceDefaultsForPaymentInfo,
                InputId = invoiceId
            };
            return DataPortal.Execute(cmd);
        }

        /// <summary>
        /// Takes an engagement id rather than an invoice id. During execution the Language entry of
        /// the CSLA global context is also sent to the procedure, so that entry must be present
        /// where DataPortal_Execute runs.
        /// </summary>
        public static InvoiceCommand GetDefaultValuesForInvoice(System.Guid engagementId)
        {
            if (!CanExecuteCommand())
                throw new System.Security.SecurityException("Not authorized to execute command");
            var cmd = new InvoiceCommand
            {
                CommandType = InvoiceCommandType.GetDefaultValuesForInvoice,
                InputId = engagementId
            };
            return DataPortal.Execute(cmd);
        }

        /// <summary>
        /// Needs no input: the answer depends only on whether one CPMetadata row flags the Invoice
        /// posting date field as hidden.
        /// </summary>
        public static InvoiceCommand IsHiddenInvoicePostingDate()
        {
            if (!CanExecuteCommand())
                throw new System.Security.SecurityException("Not authorized to execute command");
            var cmd = new InvoiceCommand
            {
                CommandType = InvoiceCommandType.IsHiddenInvoicePostingDate
            };
            return DataPortal.Execute(cmd);
        }

        /// <summary>
        /// The feature is tested for the user in the LoggedInUser entry of the global context, read
        /// during execution, not for a user chosen by the caller.
        /// </summary>
        public static InvoiceCommand DoesUserHasFeature(string featureCode)
        {
            if (!CanExecuteCommand())
                throw new System.Security.SecurityException("Not authorized to execute command");
            var cmd = new InvoiceCommand
            {
                CommandType = InvoiceCommandType.DoesUserHasFeature,
                InputString = featureCode
            };
            return DataPortal.Execute(cmd);
        }

        public static InvoiceCommand IsInClosedPeriod(System.Guid billingOfficeId, SmartDate itemDate,string type="I")
        {
            if (!CanExecuteCommand())
                throw new System.Security.SecurityException("Not authorized to execute command");
            var cmd = new InvoiceCommand
            {
                    CommandType = InvoiceCommandType.IsInClosedPeriod,
                    InputId = billingOfficeId,
                    InputDate = itemDate,
                    InputString =type
            };
            return DataPortal.Execute(cmd);
        }

        /// <summary>
        /// Spreads its three arguments over three input slots: the office in InputId, the invoice
        /// being edited in InvoiceId so it is not counted against itself, and the candidate number
        /// in InputString.
        /// </summary>
        public static InvoiceCommand IsDraftInvoiceNumberUnique(Guid billingOfficeId, Guid invoiceId, string invoiceNumber)
        {
            if (!CanExecuteCommand())
                throw new System.Security.SecurityException("Not authorized to execute command");
            var cmd = new InvoiceCommand
            {
                CommandType = InvoiceCommandType.IsDraftInvoiceNumberUnique,
                InputId = billingOfficeId,
                InvoiceId = invoiceId,
                InputString = invoiceNumber
            };
            return DataPortal.Execute(cmd);
        }

        /// <summary>
        /// The result arrives in GetInvoiceFormatTypeResult as a byte.
        /// </summary>
        public static InvoiceCommand GetInvoiceFormatType(Guid invoiceFormatId)
        {
            if (!CanExecuteCommand())
                throw new System.Security.SecurityException("Not authorized to execute command");
            var cmd = new InvoiceCommand
            {
                CommandType = InvoiceCommandType.GetInvoiceFormatType,
                InputId= invoiceFormatId
            };
            return DataPortal.Execute(cmd);
        }

        /// <summary>
        /// The result arrives in BResult: true when the office's invoice defaults have
        /// InvoiceDistribution set.
        /// </summary>
        public static InvoiceCommand IsInvoiceDistributionOn(Guid billingOfficeId)
        {
            if (!CanExecuteCommand())
                throw new System.Security.SecurityException("Not authorized to execute command");
            var cmd = new InvoiceCommand
            {
                CommandType = InvoiceCommandType.IsInvoiceDistributionOn,
                InputId = billingOfficeId
            };
            return DataPortal.Execute(cmd);
        }

        /// <summary>
        /// The result arrives in BResult: true only when the invoice has distribution rows whose
        /// amounts equal its total exactly.
        /// </summary>
        public static InvoiceCommand IsInvoiceFullyDistributed(Guid invoiceId)
        {
            if (!CanExecuteCommand())
                throw new System.Security.SecurityException("Not authorized to execute command");
            var cmd = new InvoiceCommand
            {
                CommandType = InvoiceCommandType.IsInvoiceFullyDistributed,
                InputId = invoiceId
            };
            return DataPortal.Execute(cmd);
        }

        /// <summary>
        /// The result arrives in BResult, taken from a database function for the invoice.
        /// </summary>
        public static InvoiceCommand IsAllowChangeLanguage(Guid invoiceId)
        {
            if (!CanExecuteCommand())
                throw new System.Security.SecurityException("Not authorized to execute command");
            var cmd = new InvoiceCommand
            {
                CommandType = InvoiceCommandType.IsAllowChangeLanguage,
                InputId = invoiceId
            };
            return DataPortal.Execute(cmd);
        }

        /// <summary>
        /// The result arrives in BResult, decided by the name of the page stored on the invoice's
        /// format.
        /// </summary>
        public static InvoiceCommand IsFrenchInvoice(Guid invoiceId)
        {
            if (!CanExecuteCommand())
                throw new System.Security.SecurityException("Not authorized to execute command");
            var cmd = new InvoiceCommand
            {
                CommandType = InvoiceCommandType.IsFrenchInvoice,
                InputId = invoiceId
            };
            return DataPortal.Execute(cmd);
        }

        /// <summary>
        /// The result arrives in BResult. It is false when the invoice is non-deleted, has XML data
        /// and has one of the listed committed statuses, and true otherwise.
        /// </summary>
        public static InvoiceCommand IsPreUpgradeCommittedInvoice(Guid invoiceId)
        {
            if (!CanExecuteCommand())
                throw new System.Security.SecurityException("Not authorized to execute command");
            var cmd = new InvoiceCommand
            {
                CommandType = InvoiceCommandType.IsPreUpgradeCommittedInvoice,
                InputId = invoiceId
            };
            return DataPortal.Execute(cmd);
        }
        

        /// <summary>
        /// The result arrives in SResult as text. It combines the output of the
        /// GetNextDefaultInvoiceNumber procedure with the office's draft name when one exists.
        /// </summary>
        public static InvoiceCommand GetDraftInvoiceNumber(Guid billingOfficeId)
        {
            if (!CanExecuteCommand())
                throw new System.Security.SecurityException("Not authorized to execute command");
            var cmd = new InvoiceCommand
            {
                CommandType = InvoiceCommandType.GetDraftInvoiceNumber,
                InputId = billingOfficeId
            };
            return DataPortal.Execute(cmd);
        }

        /// <summary>
        /// The result arrives in SResult only when the format row exists.
        /// </summary>
        public static InvoiceCommand GetInvoiceFormatASPID(Guid invoiceFormatId)
        {
            if (!CanExecuteCommand())
                throw new System.Security.SecurityException("Not authorized to execute command");
            var cmd = new InvoiceCommand
            {
                CommandType = InvoiceCommandType.GetInvoiceFormatASPID,
                InputId = invoiceFormatId
            };
            return DataPortal.Execute(cmd);
        }

        /// <summary>
        /// The result arrives in SResult: the AspId of the credit note's own format, or of its
        /// invoice's format when the credit note has none.
        /// </summary>
        public static InvoiceCommand GetCreditNoteFormatASPID(Guid creditNoteId)
        {
            if (!CanExecuteCommand())
                throw new System.Security.SecurityException("Not authorized to execute command");
            var cmd = new InvoiceCommand
            {
                CommandType = InvoiceCommandType.GetCreditNoteFormatASPID,
                InputId = creditNoteId
            };
            return DataPortal.Execute(cmd);
        }

       
        /// <summary>
        /// The result arrives in gResult, or Guid.Empty when no credit note matches.
        /// </summary>
        public static InvoiceCommand GetCreditNoteEngagementId(Guid creditNoteId)
        {
            if (!CanExecuteCommand())
                throw new System.Security.SecurityException("Not authorized to execute command");
            var cmd = new InvoiceCommand
            {
                CommandType = InvoiceCommandType.GetCreditNoteEngagementId,
                InputId = creditNoteId
            };
            return DataPortal.Execute(cmd);
        }

        /// <summary>
        /// The result arrives in gResult, or Guid.Empty when the invoice has no non-deleted credit
        /// note.
        /// </summary>
        public static InvoiceCommand GetCreditNoteIdByInvoiceId(Guid invoiceId)
        {
            if (!CanExecuteCommand())
                throw new System.Security.SecurityException("Not authorized to execute command");
            var cmd = new InvoiceCommand
            {
                CommandType = InvoiceCommandType.GetCreditNoteIdByInvoiceId,
                InputId = invoiceId
            };
            return DataPortal.Execute(cmd);
        }

        /// <summary>
        /// The result arrives in SResult only for a non-deleted credit note.
        /// </summary>
        public static InvoiceCommand GetCreditNoteStatus(Guid creditNoteId)
        {
            if (!CanExecuteCommand())
                throw new System.Security.SecurityException("Not authorized to execute command");
            var cmd = new InvoiceCommand
            {
                CommandType = InvoiceCommandType.GetCreditNoteStatus,
                InputId = creditNoteId
            };
            return DataPortal.Execute(cmd);
        }

        /// <summary>
        /// productId is a string holding a GUID. It is parsed only during execution, so a malformed
        /// value fails inside the data portal call rather than here. taxOnRecordDate decides
        /// whether an effective date number is computed or 0 is returned.
        /// </summary>
        public static InvoiceCommand GetProductTaxScheduleInfo(Guid engagementId, Guid workLocationGroupId, Guid workLocationId, string productId, SmartDate invoiceDate, bool taxOnRecordDate)
        {
            if (!CanExecuteCommand())
                throw new System.Security.SecurityException("Not authorized to execute command");
            var cmd = new InvoiceCommand
            {
                CommandType = InvoiceCommandType.GetProductTaxScheduleInfo,
                InputId = engagementId,
                Input1Id = workLocationGroupId,
                Input2Id = workLocationId,
                InputString = productId,
                InputDate = invoiceDate,
                InputBoolean = taxOnRecordDate
            };
            return DataPortal.Execute(cmd);
        }

        /// <summary>
        /// taxOnItemDate is sent to the SQL, which returns 0 as the effective date number when it
        /// is false. The percentage is computed either way.
        /// </summary>
        public static InvoiceCommand GetTaxScheduleInfo(Guid taxScheduleId, SmartDate invoiceDate, bool taxOnItemDate)
        {
            if (!CanExecuteCommand())
                throw new System.Security.SecurityException("Not authorized to execute command");
            var cmd = new InvoiceCommand
            {
                CommandType = InvoiceCommandType.GetTaxScheduleInfo,
                InputId = taxScheduleId,
                InputDate = invoiceDate,
                InputBoolean = taxOnItemDate
            };
            return DataPortal.Execute(cmd);
        }

        /// <summary>
        /// Puts invoiceId in InvoiceId and engagementId in InputId, the reverse of the factories
        /// that take an invoice id in InputId. billingCurrency goes to Input1String, the only
        /// lookup that uses it.
        /// </summary>
        public static InvoiceCommand GetAvailableContractValues(Guid invoiceId, Guid engagementId, string billingType, bool useBODailyConversion, string billingCurrency)
        {
            if (!CanExecuteCommand())
                throw new System.Security.SecurityException("Not authorized to execute command");
            var cmd = new InvoiceCommand
            {
                CommandType = InvoiceCommandType.GetAvailableContractValues,
                InvoiceId = invoiceId,
                InputId = engagementId,
                InputString = billingType,
                InputBoolean = useBODailyConversion,
                Input1String = billingCurrency
            };
            return DataPortal.Execute(cmd);
        }

        /// <summary>
        /// Executing this lookup writes to PreInvoicedTime and PreInvoicedSupportTime before
        /// reading. Each call therefore changes stored FixedFeeId values for the engagement's
        /// uninvoiced rows.
        /// </summary>
        public static InvoiceCommand GetProjectFixedFeeLinks(Guid engagementId)
        {
            if (!CanExecuteCommand())
                throw new System.Security.SecurityException("Not authorized to execute command");
            var cmd = new InvoiceCommand
            {
                CommandType = InvoiceCommandType.GetProjectFixedFeeLinks,
                InputId = engagementId
            };
            return DataPortal.Execute(cmd);
        }

        /// <summary>
        /// Dispatches to the query matching CommandType
        /// </summary>
        protected override void DataPortal_Execute()
        {
            // Each named enum value has a case, and every case calls exactly one private method
            // that writes its own result properties. A CommandType outside the named values
            // matches no case, so the command returns without touching the database.
            switch (CommandType)
            {
                case InvoiceCommandType.CanCreditNoteBeCreated:
                    CanCreditNoteBeCreated_Execute();
                    break;
                case InvoiceCommandType.CanCreditNoteBeDeleted:
                    CanCreditNoteBeDeleted_Execute();
                    break;
                case InvoiceCommandType.GetInvoiceDefaultsForCreditNote:
                    GetInvoiceDefaultsForCreditNote_Execute();
                    break;
                case InvoiceCommandType.GetInvoiceDefaultsForPaymentInfo:
                    GetInvoiceDefaultsForPaymentInfo_Execute();
                    break;
                case InvoiceCommandType.GetDefaultValuesForInvoice:
                    GetDefaultValuesForInvoice_Execute();
                    break;
                case InvoiceCommandType.IsHiddenInvoicePostingDate:
                    IsHiddenInvoicePostingDate_Execute();
                    break;
                case InvoiceCommandType.DoesUserHasFeature:
                    DoesUserHasFeature_Execute();
                    break;
                case InvoiceCommandType.IsInClosedPeriod:
                    IsInClosedPeriod_Execute();
                    break;
                case InvoiceCommandType.IsDraftInvoiceNumberUnique:
                    IsDraftInvoiceNumberUnique_Execute();
                    break;
                case InvoiceCommandType.GetInvoiceFormatType:
                    GetInvoiceFormatType_Execute();
                    break;
                case InvoiceCommandType.IsInvoiceDistributionOn:
                    IsInvoiceDistributionOn_Execute();
                    break;
                case InvoiceCommandType.IsAllowChangeLanguage:
                    IsAllowChangeLanguage_Execute();
                    break;
                case InvoiceCommandType.IsFrenchInvoice:
                    IsFrenchInvoice_Execute();
                    break;
                case InvoiceCommandType.IsPreUpgradeCommittedInvoice:
                    IsPreUpgradeCommittedInvoice_Execute();
                    break;
                case InvoiceCommandType.IsInvoiceFullyDistributed:
                    IsInvoiceFullyDistributed_Execute();
                    break;
                case InvoiceCommandType.GetDraftInvoiceNumber:
                    GetDraftInvoiceNumber_Execute();
                    break;
                case InvoiceCommandType.GetInvoiceFormatASPID:
                    GetInvoiceFormatASPID_Execute();
                    break;
                case InvoiceCommandType.GetCreditNoteFormatASPID:
                    GetCreditNoteFormatASPID_Execute();
                    break;
                case InvoiceCommandType.GetCreditNoteEngagementId:
                    GetCreditNoteEngagementId_Execute();
                    break;
                case InvoiceCommandType.GetCreditNoteIdByInvoiceId:
                    GetCreditNoteIdByInvoiceId_Execute();
                    break;
                case InvoiceCommandType.GetCreditNoteStatus:
                    GetCreditNoteStatus_Execute();
                    break;
                case InvoiceCommandType.GetProductTaxScheduleInfo:
                    GetProductTaxScheduleInfo_Execute();
                    break;
                case InvoiceCommandType.GetTaxScheduleInfo:
                    GetTaxScheduleInfo_Execute();
                    break;
                case InvoiceCommandType.GetAvailableContractValues:
                    GetAvailableContractValues_Execute();
                    break;
                case InvoiceCommandType.GetProjectFixedFeeLinks:
                    GetProjectFixedFeeLinks_Execute();
                    break;
            }
        }

        /// <summary>
        ///  CanCreditNoteBeCreated DataPortal_Execute
        /// </summary>
        private void CanCreditNoteBeCreated_Execute()
        {
            // Each private lookup creates its own Database from CPUtilities and disposes its
            // command and reader with using blocks, so lookups share no connection state.
            var db = CPUtilities.CreateDatabase();

            // The function is selected without FROM, so the statement yields one row whenever it
            // runs. BResult then takes the CanCreate value; the else branch covers only a read
            // that returns nothing.
            using (var cmd = CPUtilities.GetSqlStringCommand(db, @"SELECT dbo.F_CanCreditNoteBeCreated(@InvoiceId) CanCreate"))
            {
                db.AddInParameter(cmd, "@InvoiceId", DbType.Guid, InputId);
                using (CPSafeDataReader sdr = new CPSafeDataReader(db.ExecuteReader(cmd)))
                {
                    if (sdr.Read())
                        BResult = sdr.GetBoolean("CanCreate");
                    else
                        BResult = false;
                }
            }
        }

        /// <summary>
        ///  CanCreditNoteBeDeleted DataPortal_Execute
        /// </summary>
        private void CanCreditNoteBeDeleted_Execute()
        {
            var db = CPUtilities.CreateDatabase();
            StringBuilder sql = new StringBuilder();

            // A row comes back only for a non-deleted credit note whose Status is 'D', and only
            // the row's presence is tested, not the Status value read. A deleted, unknown or
            // other-status credit note gives false.
            sql.Append("SELECT Status ");
            sql.Append("FROM  CreditNotes  WITH (NOLOCK) ");
            sql.Append("WHERE CreditNoteId = @CreditNoteId ");
            sql.Append("      AND Deleted = 0 ");
            sql.Append("      AND Status = 'D' ");

            using (var cmd = CPUtilities.GetSqlStringCommand(db, sql.ToString()))
            {
                db.AddInParameter(cmd, "@CreditNoteId", DbType.Guid, InputId);
                using (CPSafeDataReader sdr = new CPSafeDataReader(db.ExecuteReader(cmd)))
                {
                    if (sdr.Read())
                        BResult = true;
                    else
                        BResult = false;
                }
            }
        }

        ///<summary>
        /// GetInvoiceDefaultsForCreditNote DataPortal_Execute
        /// </summary>
        private void GetInvoiceDefaultsForCreditNote_Execute()
        {
            var sql = new StringBuilder();
            var db = CPUtilities.CreateDatabase();

            // The aliases must match the names read below. The status text comes back unaliased as
            // Description, so the format and office descriptions are aliased to
            // InvoiceFormatDescription and BODescription to keep the names apart.
            sql.Append("SELECT Invoice.EngagementId, ");
            sql.Append("       Invoice.BillingOfficeId, ");
            sql.Append("       Invoice.InvoiceTotal, ");
            sql.Append("       Invoice.DisplayInvoiceId, ");
            sql.Append("       Invoice.InvoiceFormatId, ");
            sql.Append("       InvoiceFormats.[Description] InvoiceFormatDescription, ");
            sql.Append("       BillingOffice.[Description] BODescription, ");
            sql.Append("       Engagement.Name EngagementName, ");
            sql.Append("       Engagement.AlternateName EngagementAlternateName, ");
            sql.Append("       Engagement.InvoiceMaximum InvoiceMaximum, ");
            sql.Append("       Engagement.MaximumAmount MaximumAmount, ");
            // TotalAmount is 0 when the engagement's InvoiceMaximum bit is 0, and otherwise the
            // invoice total minus the sum of its tax rows. For example, a total of 1150 with tax
            // rows of 100 and 50 gives 1000. With no tax rows the left join produces a null sum,
            // which ISNULL turns into 0, so the total is returned unchanged.
            sql.Append("       CASE  ");
            sql.Append("         WHEN (Engagement.InvoiceMaximum = 0x0 ");
            sql.Append("                OR Engagement.MaximumAmount = NULL) ");
            sql.Append("         THEN (SELECT 0) ");
            sql.Append("         ELSE (SELECT   Inv.InvoiceTotal ");
            sql.Append("                          - ISNULL(SUM(InvTax.TaxAmount),0) ");
            sql.Append("               FROM     Invoice Inv WITH (NOLOCK) ");
            sql.Append("                        LEFT OUTER JOIN InvoiceTax InvTax WITH (NOLOCK) ");
            sql.Append("                          ON Inv.InvoiceID = InvTax.InvoiceID ");
            sql.Append("               WHERE    Inv.InvoiceID = Invoice.InvoiceID ");
            sql.Append("               GROUP BY Inv.InvoiceID, ");
            sql.Append("                        Inv.InvoiceTotal) ");
            sql.Append("       END AS TotalAmount, ");
            sql.Append("       dbo.F_ValidFormat(Invoice.InvoiceId) AS IsValidFormat, ");
            sql.Append("       InvoiceStatus.[Description] ");
            sql.Append("FROM   Invoice Invoice WITH (NOLOCK) ");
            sql.Append("       INNER JOIN InvoiceFormats InvoiceFormats WITH (NOLOCK) ");
            sql.Append("         ON Invoice.InvoiceFormatId = InvoiceFormats.InvoiceFormatId ");
            sql.Append("       INNER JOIN BillingOffice BillingOffice WITH (NOLOCK) ");
            sql.Append("         ON Invoice.BillingOfficeId = BillingOffice.BillingOfficeId ");
            sql.Append("       INNER JOIN Engagement Engagement WITH (NOLOCK) ");
            sql.Append("         ON Invoice.EngagementId = Engagement.EngagementId, ");
            // InvoiceStatus is joined with a comma and limited only by Code = 'D'. The Description
            // returned is therefore the text of that status row, not one looked up from the
            // invoice's own status, and without a 'D' row the query returns nothing.
            sql.Append("       InvoiceStatus InvoiceStatus WITH (NOLOCK) ");
            sql.Append("WHERE  Invoice.InvoiceId = @InvoiceId ");
            sql.Append("       AND InvoiceStatus.Code = 'D' ");

            using (var cmd = CPUtilities.GetSqlStringCommand(db, sql.ToString()))
            {
                db.AddInParameter(cmd, "@InvoiceId", DbType.Guid, InputId);

                using (CPSafeDataReader sdr = new CPSafeDataReader(db.ExecuteReader(cmd)))
                {
                    // A loop rather than a single Read: if several rows came back, the object
                    // built from the last row read would be kept, and with none the property stays
                    // unassigned.
                    while (sdr.Read())
                    {
                        // Arguments follow the constructor's order. DisplayInvoiceId fills
                        // InvoiceNumber, the status Description fills Status, and the invoice's
                        // own format identity and description fill the CreditNoteFormat property.
                        GetInvoiceDefaultsForCreditNoteResult = new GetInvoiceDefaultsForCreditNoteResultObject(
                            sdr.GetIdentityField("EngagementId", "EngagementName", "EngagementAlternateName"),
                            sdr.GetIdentityField("BillingOfficeId", "BODescription"),
                            sdr.GetDecimal("InvoiceTotal"),
                            sdr.GetString("Description"),
                            sdr.GetString("DisplayInvoiceId"),
                            sdr.GetBoolean("InvoiceMaximum"),
                            sdr.GetNullableDecimal("MaximumAmount"),
                            sdr.GetDecimal("TotalAmount"),
                            sdr.GetBoolean("IsValidFormat"),
                            sdr.GetIdentityField("InvoiceFormatId","InvoiceFormatDescription")
                            );
                    }
                }
            }
        }

        /// <summary>
        ///  GetInvoiceDefaultsForPaymentInfo DataPortal_Execute
        /// </summary>
        private void GetInvoiceDefaultsForPaymentInfo_Execute()
        {
            var sql = new StringBuilder();
            var db = CPUtilities.CreateDatabase();

            sql.Append("SELECT Invoice.InvoiceId, ");
            sql.Append("       Invoice.EngagementId, ");
            sql.Append("       Invoice.BillingOfficeId, ");
            sql.Append("       Invoice.InvoiceTotal, ");
            sql.Append("       Invoice.[Status], ");
            sql.Append("       Invoice.CustomerId, ");
            sql.Append("       Invoice.InvoiceCurrency, ");
            sql.Append("       Engagement.Name AS EngagementName ");
            // The inner join drops invoices without a matching engagement row, in which case the
            // result property stays unassigned.
            sql.Append("FROM   Invoice Invoice WITH (NOLOCK) ");
            sql.Append("       INNER JOIN Engagement Engagement WITH (NOLOCK) ");
            sql.Append("         ON Invoice.EngagementId = Engagement.EngagementId ");
            sql.Append("WHERE  Invoice.InvoiceId = @InvoiceId ");

            using (var cmd = CPUtilities.GetSqlStringCommand(db, sql.ToString()))
            {
                db.AddInParameter(cmd, "@InvoiceId", DbType.Guid, InputId);

                using (CPSafeDataReader sdr = new CPSafeDataReader(db.ExecuteReader(cmd)))
                {
                    while (sdr.Read())
                    {
                        // Only EngagementId is read as an identity field paired with the
                        // engagement name. The invoice, billing office and customer ids stay plain
                        // Guids, and Status is the raw code from the Invoice table.
                        GetInvoiceDefaultsForPaymenInfoResult = new GetInvoiceDefaultsForPaymenInfoResultObject(
                            sdr.GetGuid("InvoiceId"),
                            sdr.GetIdentityField("EngagementId", "EngagementName"),
                            sdr.GetGuid("BillingOfficeId"),
                            sdr.GetDecimal("InvoiceTotal"),
                            sdr.GetString("Status"),
                            sdr.GetGuid("CustomerId"),
                            sdr.GetString("InvoiceCurrency")
                            );
                    }
                }
            }
        }
        
        /// <summary>
        ///  GetDefaultValuesForInvoice DataPortal_Execute
        /// </summary>
        private void GetDefaultValuesForInvoice_Execute()
        {
            var db = CPUtilities.CreateDatabase();

            // Both locals are overwritten only when a row is read, and the result object is built
            // in the same branch, so their starting values never reach a result.
            bool bSplitBilling = false;
            Guid gMainEngagementId = Guid.Empty;

            using (var drCommand = CPUtilities.GetStoredProcCommand(db, @"daInvoice_GetDefaults"))
            {
                db.AddInParameter(drCommand, "@EngagementId", DbType.Guid, InputId);
                // The Language entry must exist in the global context: calling ToString on an
                // absent entry throws before the procedure runs.
                db.AddInParameter(drCommand, "@Language", DbType.String, Csla.ApplicationContext.GlobalContext["Language"].ToString());

                using (CPSafeDataReader sdr = new CPSafeDataReader(db.ExecuteReader(drCommand)))
                {
                    if (sdr.Read())
                    {                        
                        // A non-empty MainEngagementId in the row becomes the reported main
                        // engagement, and SplitBilling is forced to true. Otherwise the requested
                        // engagement is reported as its own main engagement and the row's
                        // SplitBilling column is used. For example, when the row returns main id
                        // M, the result carries M and true whatever the SplitBilling column holds.
                        if (sdr.GetGuid("MainEngagementId") != Guid.Empty)
                        {
                            gMainEngagementId = sdr.GetGuid("MainEngagementId");
                            bSplitBilling = true;
                        }
                        else
                        {
                            gMainEngagementId = InputId;
                            bSplitBilling = sdr.GetBoolean("SplitBilling");
                        }

                        // Positional arguments must stay in the constructor's order. Several
                        // columns feed differently named properties: OTPercentage to
                        // OvertimePercentage, MainContact to MainContactId and AllowPrjMgrBillCont
                        // to AllowProjectBillingContact. The eleven contract limit columns are
                        // read as strings.
                        GetDefaultValuesForInvoiceResult = new GetDefaultValuesForInvoiceResultObject(
                                sdr.GetIdentityField("EngagementId", "EName", "EAltName"),
                                sdr.GetIdentityField("CustomerId", "CName", "CAltName"),
                                sdr.GetIdentityField("BillingOfficeId", "BODescription"),
                                sdr.GetCodeField("BillingCurrency", "CurrencyDescription"),
                                sdr.GetCodeField("BillingType", "BillingTypeDescription"),
                                sdr.GetDecimal("ExpenseBillingPercentage"),
                                sdr.GetString("ExpenseBillingType"),
                                sdr.GetDecimal("OTPercentage"),
                                sdr.GetBoolean("InvoiceMaximum"),
                                sdr.GetNullableDecimal("MaximumAmount"),
                                sdr.GetBoolean("FedAudit"),
                                sdr.GetInt32("UseAddress"),
                                sdr.GetBoolean("PreventTaxChanges"),
                                sdr.GetBoolean("TaxExempt"),
                                sdr.GetBoolean("TaxOnRecordDate"),
                                sdr.GetIdentityField("WorkPerformedFor", "WPFName", "WPFAltName"),
                                sdr.GetString("OtherBillingInformation"),
                                sdr.GetString("InvoiceComments"),
                                sdr.GetIdentityField("InvoiceFormatId", "InvoiceFormatDescription"),
                                sdr.GetIdentityField("RemitToAddress"),
                                sdr.GetString("PaymentTerms"),
                                sdr.GetInt32("DueDateCalc"),
                                bSplitBilling,
                                sdr.GetDecimal("SplitBillingPercentage"),
                                gMainEngagementId,
                                sdr.GetBoolean("PreventInvoiceDateChanges"),
                                sdr.GetBoolean("PreventInvoiceModifications"),
                                sdr.GetBoolean("AdditionalItem"),
                                sdr.GetBoolean("PreventPaymentDueDateChange"),
                                sdr.GetString("StatusDescription"),
                                sdr.GetBoolean("useBODailyConversion"),
                                sdr.GetGuid("MainContact"),
                                sdr.GetBoolean("AllowPrjMgrBillCont"),
                                sdr.GetBoolean("PreventWriteUps"),
                                sdr.GetBoolean("GroupByProjectResourceAndRate"),
                                sdr.GetBoolean("TaxOnSum"),
                                sdr.GetBoolean("AllowItemsDescriptionChange"),
                                sdr.GetString("ContractLimitAllItemsAmount"),
                                sdr.GetString("ContractLimitTimeAmount"),
                                sdr.GetString("ContractLimitTimeEffort"),
                                sdr.GetString("ContractLimitRequestTimeAmount"),
                                sdr.GetString("ContractLimitRequestTimeEffort"),
                                sdr.GetString("ContractLimitProductAmount"),
                                sdr.GetString("ContractLimitProductQuantity"),
                                sdr.GetString("ContractLimitExpenseAmount"),
                                sdr.GetString("ContractLimitExpenseQuantity"),
                                sdr.GetString("ContractLimitFixedFeeAmount"),
                                sdr.GetString("ContractLimitAdditionalItemsAmount"),
                                sdr.GetBoolean("SelectTimeWithFixedFee"),
                                sdr.GetCodeField("InvoiceLanguage", "InvoiceLanguageDescription")
                            );
                    }
                    // Closes the reader once the single row has been consumed; the enclosing using
                    // block disposes it afterwards.
                    sdr.Close();
                }
            }
        }

        /// <summary>
        ///  GetDraftInvoiceNumber DataPortal_Execute. 
        /// </summary>
        private void GetDraftInvoiceNumber_Execute()
        {
            var sql = new StringBuilder();
            var db = CPUtilities.CreateDatabase();

            string sRetDraftInvNumber = string.Empty;

            // The procedure returns its number only through the @RetDraftInvNumber output
            // parameter, so ExecuteNonQuery is used and the value is read after execution. The
            // parameter is declared Int32 and its value is converted to text so it can be
            // concatenated below.
            using (var cmd = CPUtilities.GetStoredProcCommand(db, "GetNextDefaultInvoiceNumber"))
            {
                db.AddInParameter(cmd, "@BillingOfficeId", DbType.Guid, InputId);
                db.AddOutParameter(cmd, "@RetDraftInvNumber", DbType.Int32, 100);

                db.ExecuteNonQuery(cmd);
                sRetDraftInvNumber = Convert.ToString(db.GetParameterValue(cmd, "RetDraftInvNumber"));
            }

            // A second query on the same Database reads the office's draft name. It runs after the
            // procedure so the number it is joined to is already known.
            sql.Append("SELECT  DraftInvoiceName ");
            sql.Append("FROM    CurrentInvoiceNumber WITH (NOLOCK) ");
            sql.Append("WHERE   BillingOfficeId = @BillingOfficeId ");

            using (var cmd = CPUtilities.GetSqlStringCommand(db, sql.ToString()))
            {
                db.AddInParameter(cmd, "@BillingOfficeId", DbType.Guid, InputId);

                using (CPSafeDataReader sdr = new CPSafeDataReader(db.ExecuteReader(cmd)))
                {
                    // With a CurrentInvoiceNumber row for the office, its DraftInvoiceName and a
                    // hyphen are put in front of the number, so the name DR and number 42 give
                    // DR-42. Without a row the bare number text is returned.
                    if (sdr.Read())
                        sRetDraftInvNumber = sdr.GetString("DraftInvoiceName") + "-" + sRetDraftInvNumber;
                }
            }
            SResult = sRetDraftInvNumber;
        }

        /// <summary>
        ///  IsHiddenInvoicePostingDate DataPortal_Execute(). 
        /// </summary>
        private void IsHiddenInvoicePostingDate_Execute()
        {
            System.Text.StringBuilder sql = null;
            var db = CPUtilities.CreateDatabase();

            sql = new System.Text.StringBuilder();
            // Only the presence of a row is tested. BResult is true when CPMetadata flags the
            // InvoicePostingDate field of the Invoice entity as hidden, and false when the row is
            // absent or not hidden.
            sql.Append("SELECT Hidden ");
            sql.Append("FROM   CPMetadata  WITH (NOLOCK) ");
            sql.Append("WHERE  Entity='Invoice' ");
            sql.Append("       AND Field='InvoicePostingDate' ");
            sql.Append("       AND Hidden=1 ");

            using (var cmd = CPUtilities.GetSqlStringCommand(db, sql.ToString()))
            {
                using (CPSafeDataReader sdr = new CPSafeDataReader(db.ExecuteReader(cmd)))
                {
                    if (sdr.Read())
                        BResult = true;
                    else
                        BResult = false;
                }
            }
        }

        /// <summary>
        ///  DoesUserHasFeature DataPortal_Execute(). 
        /// </summary>
        private void DoesUserHasFeature_Execute()
        {
            System.Text.StringBuilder sql = null;
            var db = CPUtilities.CreateDatabase();

            sql = new System.Text.StringBuilder();
            // The SELECT has no FROM and returns one row exactly when the feature function gives
            // bit 1 for the user and code. Reading a row therefore means the user has the feature.
            sql.Append("SELECT 1 ");
            sql.Append("WHERE  dbo.F_FindResourceFeature(@ResourceId, @FeatureCode) = 0x1");

            using (var cmd = CPUtilities.GetSqlStringCommand(db, sql.ToString()))
            {
                // The resource id comes from the LoggedInUser entry of the global context. new
                // Guid throws FormatException when that entry is not GUID text, and ToString
                // throws when the entry is absent.
                db.AddInParameter(cmd, "@ResourceId", DbType.Guid, new Guid(ApplicationContext.GlobalContext["LoggedInUser"].ToString()));
                db.AddInParameter(cmd, "@FeatureCode", DbType.String, InputString);

                using (CPSafeDataReader sdr = new CPSafeDataReader(db.ExecuteReader(cmd)))
                {
                    if (sdr.Read())
                        BResult = true;
                    else
                        BResult = false;
                }
            }
        }

        /// <summary>
        /// Run the stored procedure Fin_GetClosedPeriodDate
        /// </summary>
        private void IsInClosedPeriod_Execute()
        {
            DbCommand cmd = null;
            var db = CPUtilities.CreateDatabase();

            // The procedure receives the billing office, the current user, the record type from
            // the factory's type argument, and the date, and returns at most one row of five
            // per-action codes.
            cmd = CPUtilities.GetStoredProcCommand(db, "Fin_GetClosedPeriodDate");
            db.AddInParameter(cmd, "@BillingOfficeId", DbType.Guid, InputId);
            db.AddInParameter(cmd, "@ResourceID", DbType.Guid, new Guid(ApplicationContext.GlobalContext["LoggedInUser"].ToString()));
            db.AddInParameter(cmd, "@RecordType", DbType.String, InputString);
            db.AddInParameter(cmd, "@Date", DbType.DateTime, InputDate);

            using (CPSafeDataReader sdr = new CPSafeDataReader(db.ExecuteReader(cmd)))
            {
                // BResult records only that a row came back. The per-action answers are the five
                // Int16 values stored in InClosedPeriodResult, read in the procedure's column
                // order.
                if (sdr.Read())
                {
                    InClosedPeriodResult = new InClosedPeriodResultObject(
                        sdr.GetInt16("CreateRecord"),
                        sdr.GetInt16("EditRecord"),
                        sdr.GetInt16("SubmitRecord"),
                        sdr.GetInt16("ApproveRecord"),
                        sdr.GetInt16("CommitRecord")
                        );
                    BResult = true;
                }
                else
                    BResult = false;
            }
        }

        /// <summary>
        ///  IsDraftInvoiceNumberUnique DataPortal_Execute. 
        /// </summary>
        private void IsDraftInvoiceNumberUnique_Execute()
        {
            var sql = new StringBuilder();
            var db = CPUtilities.CreateDatabase();

            // Looks for another non-deleted invoice in the same billing office with the same
            // display number. Excluding @InvoiceId lets an invoice keep its own number: if invoice
            // A holds 1001, checking 1001 for A finds nothing and gives true, while checking 1001
            // for invoice B finds A and gives false.
            sql.Append("SELECT  DisplayInvoiceId ");
            sql.Append("FROM    Invoice WITH (NOLOCK) ");
            sql.Append("WHERE   Deleted = 0x0 ");
            sql.Append("    AND BillingOfficeId = @BillingOfficeId ");
            sql.Append("    AND ISNULL(DisplayInvoiceId,'') = @InoiceNumber ");
            sql.Append("    AND InvoiceId <> @InvoiceId ");

            using (var cmd = CPUtilities.GetSqlStringCommand(db, sql.ToString()))
            {
                db.AddInParameter(cmd, "@BillingOfficeId", DbType.Guid, InputId);
                // The parameter is spelled @InoiceNumber in both the SQL text and this call, and
                // the two spellings must stay identical for the value to bind.
                db.AddInParameter(cmd, "@InoiceNumber", DbType.String, InputString);
                db.AddInParameter(cmd, "@InvoiceId", DbType.Guid, InvoiceId);

                using (CPSafeDataReader sdr = new CPSafeDataReader(db.ExecuteReader(cmd)))
                {
                    if (sdr.Read())
                        BResult = false;
                    else
                        BResult = true;
                }
            }
        }

        /// <summary>
        ///  GetInvoiceFormatType DataPortal_Execute. 
        /// </summary>
        private void GetInvoiceFormatType_Execute()
        {
            var sql = new StringBuilder();
            // Starts at 0, so an unknown or deleted format yields 0. The loop keeps the last
            // FormatType read if several rows matched.
            byte bFormatType = 0;
            var db = CPUtilities.CreateDatabase();

            sql.Append("SELECT  FormatType ");
            sql.Append("FROM    InvoiceFormats WITH (NOLOCK) ");
            sql.Append("WHERE   Deleted = 0x0 ");
            sql.Append("    AND InvoiceFormatId = @InvoiceFormat ");

            using (var cmd = CPUtilities.GetSqlStringCommand(db, sql.ToString()))
            {
                db.AddInParameter(cmd, "@InvoiceFormat", DbType.Guid, InputId);

                using (CPSafeDataReader sdr = new CPSafeDataReader(db.ExecuteReader(cmd)))
                {
                    while (sdr.Read())
                    {
                        bFormatType = sdr.GetByte("FormatType");
                    }
                    GetInvoiceFormatTypeResult = bFormatType;
                }
            }
        }

        /// <summary>
        ///  IsInvoiceDistributionOn DataPortal_Execute. 
        /// </summary>
        private void IsInvoiceDistributionOn_Execute()
        {
            var db = CPUtilities.CreateDatabase();
            var sql = new StringBuilder();

            sql.Append("SELECT InvoiceDistribution ");
            sql.Append("FROM   BillingOfficeInvoiceDefaults WITH (NOLOCK) ");
            sql.Append("WHERE  BillingOfficeId = @BillingOfficeId ");
            sql.Append("       AND InvoiceDistribution = 0x1 ");

            using (var cmd = CPUtilities.GetSqlStringCommand(db, sql.ToString()))
            {
                db.AddInParameter(cmd, "@BillingOfficeId", DbType.Guid, InputId);

                // The filter keeps only rows with InvoiceDistribution = 1, so BResult is true
                // exactly when the office has such a row.
                using (CPSafeDataReader sdr = new CPSafeDataReader(db.ExecuteReader(cmd)))
                {
                    if (sdr.Read())
                        BResult = true;
                    else
                        BResult = false;
                }
            }
        }

        /// <summary>
        ///  IsAllowChangeLanguage DataPortal_Execute. 
        /// </summary>
        private void IsAllowChangeLanguage_Execute()
        {
            Database db = CPUtilities.CreateDatabase();
            // The function is selected without FROM, so one row comes back and BResult takes the
            // function's value for the invoice.
            string sql = @"SELECT dbo.F_IsInvoiceAllowChangeLanguage(@InvoiceId) AS AllowChangeLanguage";

            using (DbCommand cmd = CPUtilities.GetSqlStringCommand(db, sql.ToString()))
            {
                db.AddInParameter(cmd, "@InvoiceId", DbType.Guid, InputId);

                using (CPSafeDataReader sdr = new CPSafeDataReader(db.ExecuteReader(cmd)))
                {
                    if (sdr.Read())
                        BResult = sdr.GetBoolean("AllowChangeLanguage");
                    else
                        BResult = false;
                }
            }
        }

        /// <summary>
        ///  IsPreUpgradeCommittedInvoice DataPortal_Execute. 
        /// </summary>
        private void IsPreUpgradeCommittedInvoice_Execute()
        {
            Database db = CPUtilities.CreateDatabase();

            // Returns a row only for a non-deleted invoice that has an InvoiceXmlData row and one
            // of the statuses C, CR, P, PP, S or X. TOP 1 1 reduces the query to an existence
            // test.
            string sql = @"
SELECT TOP 1 1
FROM   InvoiceXmlData ixd WITH (NOLOCK)
       INNER JOIN Invoice i WITH (NOLOCK)
         ON i.InvoiceID = ixd.InvoiceID
WHERE  ixd.InvoiceId = @InvoiceId
       AND i.Deleted = 0x0
       AND i.status IN ('C','CR','P','PP','S','X')
";
            using (DbCommand cmd = CPUtilities.GetSqlStringCommand(db, sql.ToString()))
            {
                db.AddInParameter(cmd, "@InvoiceId", DbType.Guid, InputId);

                using (CPSafeDataReader sdr = new CPSafeDataReader(db.ExecuteReader(cmd)))
                {
                    // The test is inverted: finding a row sets false. True therefore covers
                    // invoices without XML data as well as invoices outside the listed statuses or
                    // marked deleted.
                    if (sdr.Read())
                        BResult = false; // pre-upgrade committed invoices cannot be rebilled since there is no xml data for them
                    else
                        BResult = true;
                }
            }
        }

        /// <summary>
        ///  IsFrenchInvoice DataPortal_Execute. 
        /// </summary>
        private void IsFrenchInvoice_Execute()
        {
            var db = CPUtilities.CreateDatabase();

            // Checks the format's ASPID for either page name with CHARINDEX. Both tests are
            // needed, because uiInvoiceGeneralFrenchEU.asp does not contain
            // uiInvoiceGeneralFrench.asp: the EU sits before .asp. An invoice whose format matches
            // neither name, or an unknown invoice, gives false.
            string sql = @"
 SELECT TOP 1 1
 FROM   Invoice i WITH (NOLOCK)
        INNER JOIN InvoiceFormats inf WITH (NOLOCK)
          ON inf.InvoiceFormatId = i.InvoiceFormatId
 WHERE  i.InvoiceID = @InvoiceId
        AND (CHARINDEX('uiInvoiceGeneralFrenchEU.asp',inf.ASPID) > 0
              OR CHARINDEX('uiInvoiceGeneralFrench.asp',inf.ASPID) > 0)
";

            using (var cmd = CPUtilities.GetSqlStringCommand(db, sql.ToString()))
            {
                db.AddInParameter(cmd, "@InvoiceId", DbType.Guid, InputId);

                using (CPSafeDataReader sdr = new CPSafeDataReader(db.ExecuteReader(cmd)))
                {
                    if (sdr.Read())
                        BResult = true;
                    else
                        BResult = false;
                }
            }
        }

        /// <summary>
        ///  IsInvoiceFullyDistributed DataPortal_Execute. 
        /// </summary>
        private void IsInvoiceFullyDistributed_Execute()
        {
            var db = CPUtilities.CreateDatabase();
            StringBuilder sql = new StringBuilder();
            // Set first so that every path that does not reach the comparison below, including an
            // empty result, leaves false.
            BResult = false;
            // The inner join returns a row only when the invoice has at least one distribution
            // row. ISNULL counts null amounts as 0, and grouping by InvoiceTotal collapses the
            // rows into one per invoice.
            sql.Append("SELECT sum(ISNULL(ID.Amount,0)) InvoiceDistAmount, ");
            sql.Append("       I.InvoiceTotal ");
            sql.Append("FROM   Invoice I WITH (NOLOCK) ");
            sql.Append("       INNER JOIN InvoiceDistribution ID WITH (NOLOCK) ");
            sql.Append("         ON I.InvoiceId = ID.InvoiceId ");
            sql.Append("WHERE  ID.InvoiceId = @InvoiceId ");
            sql.Append("GROUP BY I.InvoiceTotal ");

            using (var cmd = CPUtilities.GetSqlStringCommand(db, sql.ToString()))
            {
                db.AddInParameter(cmd, "@InvoiceId", DbType.Guid, InputId);

                using (CPSafeDataReader sdr = new CPSafeDataReader(db.ExecuteReader(cmd)))
                {
                    // Needs an exact decimal match. A total of 500 with distributions of 200 and
                    // 300 gives true, while 200 and 299.99, or an over-distribution totalling 600,
                    // gives false. Both columns are read from the same row in one condition.
                    if (sdr.Read() && sdr.GetDecimal("InvoiceDistAmount") == sdr.GetDecimal("InvoiceTotal"))
                    {
                        BResult = true;
                    }
                }
            }
        }

        /// <summary>
        ///  GetInvoiceFormatASPID DataPortal_Execute. 
        /// </summary>
        private void GetInvoiceFormatASPID_Execute()
        {
            var db = CPUtilities.CreateDatabase();

            // SResult is assigned only when the format row exists; this query does not filter on a
            // Deleted column.
            using (var cmd = CPUtilities.GetSqlStringCommand(db, @"SELECT ASPID FROM InvoiceFormats WITH (NOLOCK) WHERE InvoiceFormatId = @InvoiceFormatId"))
            {
                db.AddInParameter(cmd, "@InvoiceFormatId", DbType.Guid, InputId);

                using (CPSafeDataReader sdr = new CPSafeDataReader(db.ExecuteReader(cmd)))
                {
                    if (sdr.Read())
                        SResult = sdr.GetString("ASPID");
                }
            }
        }

        /// <summary>
        ///  GetCreditNoteFormatASPID DataPortal_Execute. 
        /// </summary>
        private void GetCreditNoteFormatASPID_Execute()
        {
            var db = CPUtilities.CreateDatabase();
            StringBuilder sql = new StringBuilder();

            sql.Append("  ");
            // Two branches split on whether the credit note has its own CreditNoteFormatId. If it
            // does, that format's AspId is returned; if not, the AspId of the format of the
            // invoice the credit note belongs to. The IS NOT NULL and IS NULL conditions make the
            // branches exclusive, so one credit note yields at most one AspId.
            sql.Append("SELECT InvoiceFormats.AspId ");
            sql.Append("FROM   CreditNotes CreditNotes WITH (NOLOCK) ");
            sql.Append("       JOIN InvoiceFormats InvoiceFormats WITH (NOLOCK) ");
            sql.Append("         ON CreditNotes.CreditNoteFormatId = InvoiceFormats.InvoiceFormatId ");
            sql.Append("WHERE  CreditNotes.Deleted = 0x0 ");
            sql.Append("       AND CreditNotes.CreditNoteID = @CreditNoteID ");
            sql.Append("       AND CreditNotes.CreditNoteFormatId IS NOT NULL ");
            sql.Append("UNION  ");
            sql.Append("SELECT InvoiceFormats.AspId ");
            sql.Append("FROM   CreditNotes CreditNotes WITH (NOLOCK) ");
            sql.Append("       JOIN Invoice Invoice WITH (NOLOCK) ");
            sql.Append("         ON CreditNotes.InvoiceId = Invoice.InvoiceId ");
            sql.Append("       JOIN InvoiceFormats InvoiceFormats WITH (NOLOCK) ");
            sql.Append("         ON Invoice.InvoiceFormatId = InvoiceFormats.InvoiceFormatId ");
            sql.Append("WHERE  CreditNotes.Deleted = 0x0 ");
            sql.Append("       AND CreditNotes.CreditNoteID = @CreditNoteID ");
            sql.Append("       AND CreditNotes.CreditNoteFormatId IS NULL ");

            using (var cmd = CPUtilities.GetSqlStringCommand(db, sql.ToString()))
            {
                db.AddInParameter(cmd, "@CreditNoteID", DbType.Guid, InputId);

                using (CPSafeDataReader sdr = new CPSafeDataReader(db.ExecuteReader(cmd)))
                {
                    if (sdr.Read())
                        SResult = sdr.GetString("AspId");
                }
            }
        }

        /// <summary>
        ///  GetCreditNoteEngagementId DataPortal_Execute. 
        /// </summary>
        private void GetCreditNoteEngagementId_Execute()
        {
            var db = CPUtilities.CreateDatabase();
            StringBuilder sql = new StringBuilder();

            sql.Append("  ");
            // Matches on the credit note id alone, with no Deleted condition, so a credit note
            // marked deleted still returns its engagement.
            sql.Append("SELECT CreditNotes.EngagementID ");
            sql.Append("FROM   CreditNotes CreditNotes WITH (NOLOCK) ");
            sql.Append("WHERE  CreditNotes.CreditNoteID = @CreditNoteId ");

            using (var cmd = CPUtilities.GetSqlStringCommand(db, sql.ToString()))
            {
                db.AddInParameter(cmd, "@CreditNoteId", DbType.Guid, InputId);

                using (CPSafeDataReader sdr = new CPSafeDataReader(db.ExecuteReader(cmd)))
                {
                    if (sdr.Read())
                        gResult = sdr.GetGuid("EngagementID");
                    else
                        gResult = Guid.Empty;
                }
            }
        }

        /// <summary>
        ///  GetCreditNoteIdByInvoiceId DataPortal_Execute. 
        /// </summary>
        private void GetCreditNoteIdByInvoiceId_Execute()
        {
            var db = CPUtilities.CreateDatabase();
            StringBuilder sql = new StringBuilder();

            sql.Append("  ");
            // When an invoice has more than one non-deleted credit note, the first row read is
            // used. The query has no ORDER BY, so which one comes first is not fixed.
            sql.Append("SELECT CreditNotes.CreditNoteID ");
            sql.Append("FROM   CreditNotes CreditNotes WITH (NOLOCK) ");
            sql.Append("WHERE  CreditNotes.Deleted = 0x0 ");
            sql.Append("       AND InvoiceID = @InvoiceID ");

            using (var cmd = CPUtilities.GetSqlStringCommand(db, sql.ToString()))
            {
                db.AddInParameter(cmd, "@InvoiceID", DbType.Guid, InputId);

                using (CPSafeDataReader sdr = new CPSafeDataReader(db.ExecuteReader(cmd)))
                {
                    if (sdr.Read())
                        gResult = sdr.GetGuid("CreditNoteID");
                    else
                        gResult = Guid.Empty;
                }
            }
        }

        /// <summary>
        ///  GetCreditNoteStatus DataPortal_Execute. 
        /// </summary>
        private void GetCreditNoteStatus_Execute()
        {
            var db = CPUtilities.CreateDatabase();

            // Deleted credit notes are excluded, so for them SResult keeps the value the command
            // arrived with.
            using (var cmd = CPUtilities.GetSqlStringCommand(db, @"SELECT Status FROM CreditNotes WITH (NOLOCK) WHERE CreditNoteId = @CreditNoteId AND Deleted=0x0"))
            {
                db.AddInParameter(cmd, "@CreditNoteId", DbType.Guid, InputId);

                using (CPSafeDataReader sdr = new CPSafeDataReader(db.ExecuteReader(cmd)))
                {
                    if (sdr.Read())
                        SResult = sdr.GetString("Status");
                }
            }
        }

        /// <summary>
        ///  GetProductTaxScheduleInfo DataPortal_Execute. 
        /// </summary>
        private void GetProductTaxScheduleInfo_Execute()
        {
            var db = CPUtilities.CreateDatabase();
            StringBuilder sql = new StringBuilder();

            // The two SQL texts differ only in EffectiveDateInt. With the record-date flag true it
            // comes from F_TaxScheduleMinEffectiveDate for @Date; otherwise it is the constant 0.
            if (InputBoolean)
            {
                sql.Append("SELECT TaxScheduleId, ");
                sql.Append("       Name, ");
                sql.Append("       dbo.F_TaxSchedulePercent(TaxScheduleId, @Date) as Percentage, ");
                sql.Append("       dbo.F_TaxScheduleMinEffectiveDate(TaxScheduleId, @Date) AS EffectiveDateInt ");
                // TaxSchedule and EngagementWorkDefaults are joined with a comma. The schedule row
                // is chosen by F_GetProductTaxSchedule from the engagement's bill-to location
                // group and location together with the passed work location group, location,
                // product and date.
                sql.Append("FROM  TaxSchedule TS WITH (NOLOCK), ");
                sql.Append("      EngagementWorkDefaults E WITH (NOLOCK) ");
                sql.Append("WHERE E.EngagementId = @EngagementId ");
                sql.Append("      AND TS.TaxScheduleId = dbo.F_GetProductTaxSchedule(E.BillToWorklocationGroupId, ");
                sql.Append("            E.BillToWorkLocationId, @WorkLocationGroupId, @WorkLocationId, @ProductId, @Date) ");
            }
            else
            {
                sql.Append("SELECT TaxScheduleId, ");
                sql.Append("       Name, ");
                sql.Append("       dbo.F_TaxSchedulePercent(TaxScheduleId, @Date) as Percentage, ");
                sql.Append("       0 AS EffectiveDateInt ");
                sql.Append("FROM  TaxSchedule TS WITH (NOLOCK), ");
                sql.Append("      EngagementWorkDefaults E WITH (NOLOCK) ");
                sql.Append("WHERE E.EngagementId = @EngagementId ");
                sql.Append("      AND TS.TaxScheduleId = dbo.F_GetProductTaxSchedule(E.BillToWorklocationGroupId, ");
                sql.Append("            E.BillToWorkLocationId, @WorkLocationGroupId, @WorkLocationId, @ProductId, @Date) ");
            }

            using (var cmd = CPUtilities.GetSqlStringCommand(db, sql.ToString()))
            {
                db.AddInParameter(cmd, "@EngagementId", DbType.Guid, InputId);
                db.AddInParameter(cmd, "@WorkLocationGroupId", DbType.Guid, Input1Id);
                db.AddInParameter(cmd, "@WorkLocationId", DbType.Guid, Input2Id);
                // InputString must hold GUID text; new Guid throws FormatException here otherwise,
                // inside the data portal call.
                db.AddInParameter(cmd, "@ProductId", DbType.Guid, new Guid(InputString));
                db.AddInParameter(cmd, "@Date", DbType.DateTime, InputDate);

                using (CPSafeDataReader sdr = new CPSafeDataReader(db.ExecuteReader(cmd)))
                {
                    if (sdr.Read())
                    {
                        GetProductTaxScheduleInfoResult = new GetProductTaxScheduleInfoResultObject(
                            sdr.GetIdentityField("TaxScheduleId", "Name"),
                            sdr.GetDecimal("Percentage"),
                            sdr.GetInt32("EffectiveDateInt")
                        );
                    }
                    else
                    {
                        // No matching schedule still produces a result object, with an identity
                        // field holding an empty Guid and zero for both percentage and effective
                        // date number, so the caller always receives an object.
                        GetProductTaxScheduleInfoResult = new GetProductTaxScheduleInfoResultObject(
                            new IdentityField<Guid>(new Guid("00000000-0000-0000-0000-000000000000")),
                            0,
                            0
                        );
                    }
                }
            }
        }

        /// <summary>
        ///  GetTaxScheduleInfo DataPortal_Execute.
        /// </summary>
        private void GetTaxScheduleInfo_Execute()
        {
            var db = CPUtilities.CreateDatabase();
            StringBuilder sql = new StringBuilder();
            
            // The SELECT has no FROM, so one row comes back for any input. The CASE sends 0 as
            // EffectiveDateInt when @TaxOnItemDate is false, and otherwise the minimum effective
            // date number from the schedule function.
            sql.Append("SELECT dbo.F_TaxSchedulePercent(@TaxScheduleId,  ");
            sql.Append("                                @InvoiceDate) AS Percentage,  ");
            sql.Append("       CASE WHEN @TaxOnItemDate = 0x0 ");
            sql.Append("            THEN 0 ");
            sql.Append("            ELSE dbo.F_TaxScheduleMinEffectiveDate(@TaxScheduleId, @InvoiceDate) ");
            sql.Append("       END AS EffectiveDateInt ");

            using (var cmd = CPUtilities.GetSqlStringCommand(db, sql.ToString()))
            {
                db.AddInParameter(cmd, "@TaxScheduleId", DbType.Guid, InputId);
                db.AddInParameter(cmd, "@InvoiceDate", DbType.Date, InputDate);
                db.AddInParameter(cmd, "@TaxOnItemDate", DbType.Boolean, InputBoolean);

                using (CPSafeDataReader sdr = new CPSafeDataReader(db.ExecuteReader(cmd)))
                {
                    if (sdr.Read())
                    {
                        dResult = sdr.GetDecimal("Percentage");
                        iResult = sdr.GetInt32("EffectiveDateInt");
                    }
                    else
                    {
                        dResult = 0;
                        iResult = 0;
                    }
                }
            }
        }

        /// <summary>
        /// Gets the availbale contract values for contractor limits
        /// </summary>
        private void GetAvailableContractValues_Execute()
        {
            Database db = null;
            DbCommand cmd = null;

            // Get the Database instance to query
            db = CPUtilities.CreateDatabase();

            // Retrieve the command wrapper pointing at the stored procedure
            cmd = CPUtilities.GetStoredProcCommand(db, "daInvoice_GetAvailableContractAmounts");

            // Add the parameters
            db.AddInParameter(cmd, "@InvoiceId", DbType.Guid, InvoiceId);
            // The engagement goes in InputId, while the invoice was bound from InvoiceId just
            // above. The current user id from the LoggedInUser entry of the global context is also
            // sent as @ResourceId.
            db.AddInParameter(cmd, "@EngagementId", DbType.Guid, InputId);
            db.AddInParameter(cmd, "@BillingType", DbType.String, InputString);
            db.AddInParameter(cmd, "@UseBODailyConversion", DbType.Boolean, InputBoolean);
            db.AddInParameter(cmd, "@BillingCurrency", DbType.String, Input1String);
            db.AddInParameter(cmd, "@ResourceId", DbType.Guid, new Guid(ApplicationContext.GlobalContext["LoggedInUser"].ToString()));

            using (CPSafeDataReader sdr = new CPSafeDataReader(db.ExecuteReader(cmd)))
            {
                // The procedure's ...Limit columns fill the Available... properties in the same
                // positional order. Each may be null, and a null is kept rather than turned into
                // 0.
                if (sdr.Read())
                {
                    GetAvailableContractValuesResult = new GetAvailableContractValuesResultObject(
                            sdr.GetNullableDecimal("AllItemsAmountLimit"),
                            sdr.GetNullableDecimal("TimeAmountLimit"),
                            sdr.GetNullableDecimal("TimeEffortLimit"),
                            sdr.GetNullableDecimal("RequestTimeAmountLimit"),
                            sdr.GetNullableDecimal("RequestTimeEffortLimit"),
                            sdr.GetNullableDecimal("ProductAmountLimit"),
                            sdr.GetNullableDecimal("ProductQuantityLimit"),
                            sdr.GetNullableDecimal("ExpenseAmountLimit"),
                            sdr.GetNullableDecimal("ExpenseQuantityLimit"),
                            sdr.GetNullableDecimal("FixedFeeAmountLimit"),
                            sdr.GetNullableDecimal("AdditionalItemsAmountLimit")
                        );

                    // BResult marks that GetAvailableContractValuesResult was filled on this run.
                    BResult = true;
                }
                else
                    BResult = false;
            }
        }
        
        /// <summary>
        /// Refreshes the Fixed Fee project links in Preinvoiced Time and Preinvoiced Support Time and returns the linked projects as a dictionary.
        /// </summary>
        private void GetProjectFixedFeeLinks_Execute()
        {
            // State for grouping the ordered rows: the fixed fee id of the group being collected,
            // the project list for that group, and the finished map from fixed fee id to project
            // list.
            IList<Guid> gFixedFeeProjects = new List<Guid>();
            Guid gFixedFeeId = Guid.Empty;
            IDictionary<Guid, IList<Guid>> idProjects = new Dictionary<Guid, IList<Guid>>();

            // One batch of three statements run by a single command. Two UPDATEs refresh
            // FixedFeeId on uninvoiced fixed-fee rows of the engagement, then a SELECT reads the
            // links from both tables, so the read sees the refreshed values. The SELECT's ORDER BY
            // on FixedFeeId then ProjectId is what the grouping loop depends on.
            string sql = @"
/* Refresh FixedFeeId in PreInvoicedTime */
UPDATE PreInvoicedTime
	SET FixedFeeId = CASE WHEN tm.InvoiceStatus = 0x00 THEN t.FixedFeeId ELSE tm.FixedFeeId END
FROM PreInvoicedTime pt
INNER JOIN Tasks t WITH (NOLOCK) ON pt.TaskId = t.TaskId
INNER JOIN Time tm WITH (NOLOCK) ON pt.TimeId = tm.TimeId
WHERE pt.EngagementId = @EngagementId
    AND pt.FixedFee = 0x01
    AND pt.InvoiceStatus = 0;

/* Refresh FixedFeeId in PreInvoicedSupportTime */
UPDATE PreInvoicedSupportTime
	SET FixedFeeId = CASE WHEN tm.InvoiceStatus = 0x00 THEN ff.FixedFeeId ELSE tm.FixedFeeId END
FROM PreInvoicedSupportTime pt
INNER JOIN Request rq WITH (NOLOCK) ON pt.RequestId = rq.RequestId
INNER JOIN RequestTime tm WITH (NOLOCK) ON pt.RequestTimeId = tm.RequestTimeId
OUTER APPLY (SELECT  CASE WHEN FixedFeeId = '00000000-0000-0000-0000-000000000000' THEN NULL ELSE FixedFeeId END FixedFeeId
			FROM	  EngRequestBillingRule  WITH (NOLOCK)
			WHERE   EngagementId = pt.EngagementId
					AND RequestType = rq.RequestType
					AND RequestBillingType = 4
					AND Deleted = 0x0
			UNION
			SELECT  CASE WHEN ER.FixedFeeId = '00000000-0000-0000-0000-000000000000' THEN NULL ELSE FixedFeeId END FixedFeeId
			FROM    EngRequestBillingRule ER WITH (NOLOCK)
			WHERE	  ER.EngagementId = pt.EngagementId
					AND ER.RequestType IS NULL 
					AND ER.RequestBillingType = 4
					AND ER.Deleted = 0x0
					AND NOT EXISTS(SELECT TOP 1 BR.RequestType FROM EngRequestBillingRule BR WITH (NOLOCK) WHERE BR.EngagementId = pt.EngagementId AND BR.Deleted = 0x0 AND rq.RequestType = BR.RequestType)
		) ff
WHERE  pt.EngagementId = @EngagementId
    AND pt.FixedFeeTime = 0x01
	AND pt.InvoiceStatus = 0;

/* Get FixedFee project and request links */
SELECT  FixedFeeId, ProjectId 
FROM	PreInvoicedTime WITH (NOLOCK) 
WHERE	Invoiceid IS NULL 
	AND FixedFeeId IS NOT NULL
	AND EngagementId = @EngagementId
UNION
SELECT  FixedFeeId, RequestId ProjectId 
FROM	PreInvoicedSupportTime WITH (NOLOCK) 
WHERE	Invoiceid IS NULL 
	AND FixedFeeId IS NOT NULL
	AND EngagementId = @EngagementId
ORDER BY FixedFeeId, ProjectId;";

            // In PreInvoicedTime, a row whose time entry has InvoiceStatus 0 takes its task's
            // FixedFeeId, otherwise the time entry's own. In PreInvoicedSupportTime, an uninvoiced
            // entry takes the FixedFeeId of the engagement's billing rule with RequestBillingType
            // 4 for the request's type, or of the rule without a type when none exists for that
            // type.
            Database db = CPUtilities.CreateDatabase();
            using (DbCommand cmd = CPUtilities.GetSqlStringCommand(db, sql))
            {
                db.AddInParameter(cmd, "@EngagementId", DbType.Guid, InputId);

                using (var sdr = new CPSafeDataReader(db.ExecuteReader(cmd)))
                {
                    while (sdr.Read())
                    {
                        // A group is closed when the fixed fee id changes. Trace rows (F1,P1),
                        // (F1,P2), (F2,P3): the first row only starts group F1, and the second
                        // adds P2. The third sees F2 differ, stores F1 with [P1,P2] and starts a
                        // new list. The ContainsKey test keeps Add from throwing if an id already
                        // stored were met again.
                        if (gFixedFeeId != Guid.Empty && !idProjects.ContainsKey(gFixedFeeId) && gFixedFeeId != sdr.GetGuid("FixedFeeId"))
                        {
                            // ToList stores a copy and a fresh list is then started, so rows read
                            // later cannot change a group already stored.
                            idProjects.Add(gFixedFeeId, gFixedFeeProjects.ToList());
                            gFixedFeeProjects = new List<Guid>();
                        }

                        gFixedFeeId = sdr.GetGuid("FixedFeeId");
                        gFixedFeeProjects.Add(sdr.GetGuid("ProjectId"));
                    }

                    // The last group is never closed inside the loop, so it is stored here,
                    // completing the trace with F2 mapped to [P3]. With no rows, gFixedFeeId stays
                    // Guid.Empty and the map stays empty.
                    if (gFixedFeeId != Guid.Empty && !idProjects.ContainsKey(gFixedFeeId))
                    {
                        idProjects.Add(gFixedFeeId, gFixedFeeProjects);
                    }

                    // The dictionary built above is passed to the result object as it stands.
                    GetProjectFixedFeeLinksResult = new GetProjectFixedFeeLinksResultObject(idProjects);
                }
            }
        }

        #region "Structures"

        /// <summary>
        /// Holds the five Int16 values from Fin_GetClosedPeriodDate in the procedure's column
        /// order: create, edit, submit, approve and commit. Getters use GetProperty, which applies
        /// CSLA read authorization. The private setters use LoadProperty, so values are set only
        /// through the constructor.
        /// </summary>
        [Serializable]
        public class InClosedPeriodResultObject : CPReadOnlyBase<InClosedPeriodResultObject>
        {
            public static readonly PropertyInfo<Int16> CreateRecordProperty = RegisterProperty<Int16>(c => c.CreateRecord);
            public Int16 CreateRecord
            {
                get { return GetProperty(CreateRecordProperty); }
                private set { LoadProperty(CreateRecordProperty, value); }
            }

            public static readonly PropertyInfo<Int16> EditRecordProperty = RegisterProperty<Int16>(c => c.EditRecord);
            public Int16 EditRecord
            {
                get { return GetProperty(EditRecordProperty); }
                private set { LoadProperty(EditRecordProperty, value); }
            }

            public static readonly PropertyInfo<Int16> SubmitRecordProperty = RegisterProperty<Int16>(c => c.SubmitRecord);
            public Int16 SubmitRecord
            {
                get { return GetProperty(SubmitRecordProperty); }
                private set { LoadProperty(SubmitRecordProperty, value); }
            }

            public static readonly PropertyInfo<Int16> ApproveRecordProperty = RegisterProperty<Int16>(c => c.ApproveRecord);
            public Int16 ApproveRecord
            {
                get { return GetProperty(ApproveRecordProperty); }
                private set { LoadProperty(ApproveRecordProperty, value); }
            }

            public static readonly PropertyInfo<Int16> CommitRecordProperty = RegisterProperty<Int16>(c => c.CommitRecord);
            public Int16 CommitRecord
            {
                get { return GetProperty(CommitRecordProperty); }
                private set { LoadProperty(CommitRecordProperty, value); }
            }

            /// <summary>
            /// Leaves all five values at 0.
            /// </summary>
            public InClosedPeriodResultObject() { }

            public InClosedPeriodResultObject(
                Int16 createRecord,
                Int16 editRecord,
                Int16 submitRecord,
                Int16 approveRecord,
                Int16 commitRecord
                )
            {
                // Assigns through the private setters in argument order. Swapping two Int16
                // arguments at the call site would swap their values silently, since all five
                // share one type.
                CreateRecord = createRecord;
                EditRecord = editRecord;
                SubmitRecord = submitRecord;
                ApproveRecord = approveRecord;
                CommitRecord = commitRecord;
            }
        }

        /// <summary>
        /// For strongly typed Structures
        /// </summary>
        [Serializable]
        public class GetInvoiceDefaultsForCreditNoteResultObject : CPReadOnlyBase<GetInvoiceDefaultsForCreditNoteResultObject>
        {
            /// <summary>
            /// Carries one row of GetInvoiceDefaultsForCreditNote. Status, InvoiceNumber,
            /// InvoiceMaximum, MaximumAmount, TotalAmount and IsValidFormat have public setters, so
            /// callers can change them on the returned object. The identity fields and InvoiceTotal
            /// are set only through the constructor.
            /// </summary>
            public static readonly PropertyInfo<IdentityField<System.Guid>> EngagementIdProperty = RegisterProperty<IdentityField<System.Guid>>(c => c.EngagementId);
            public IdentityField<System.Guid> EngagementId
            {
                get { return GetProperty(EngagementIdProperty); }
                private set { LoadProperty(EngagementIdProperty, value); }
            }

            public static readonly PropertyInfo<IdentityField<System.Guid>> BillingOfficeIdProperty = RegisterProperty<IdentityField<System.Guid>>(c => c.BillingOfficeId);
            public IdentityField<System.Guid> BillingOfficeId
            {
                get { return GetProperty(BillingOfficeIdProperty); }
                private set { LoadProperty(BillingOfficeIdProperty, value); }
            }
            
            public static readonly PropertyInfo<decimal> InvoiceTotalProperty = RegisterProperty<decimal>(c => c.InvoiceTotal);
            public decimal InvoiceTotal
            {
                get { return GetProperty(InvoiceTotalProperty); }
                private set { LoadProperty(InvoiceTotalProperty, value); }
            }

            /// <summary>
            /// Filled with the Description of the InvoiceStatus row whose Code is 'D', not with a
            /// code read from the invoice.
            /// </summary>
            public static readonly PropertyInfo<string> StatusProperty = RegisterProperty<string>(c => c.Status);
            public string Status
            {
                get { return GetProperty(StatusProperty); }
                set { LoadProperty(StatusProperty, value); }
            }

            /// <summary>
            /// Filled from the invoice's DisplayInvoiceId column.
            /// </summary>
            public static readonly PropertyInfo<string> InvoiceNumberProperty = RegisterProperty<string>(c => c.InvoiceNumber);
            public string InvoiceNumber
            {
                get { return GetProperty(InvoiceNumberProperty); }
                set { LoadProperty(InvoiceNumberProperty, value); }
            }

            public static readonly PropertyInfo<bool> InvoiceMaximumProperty = RegisterProperty<bool>(p => p.InvoiceMaximum);
            public bool InvoiceMaximum
            {
                get { return GetProperty(InvoiceMaximumProperty); }
                set { LoadProperty(InvoiceMaximumProperty, value); }
            }

            /// <summary>
            /// Nullable so that an engagement without a maximum amount can be carried as null.
            /// </summary>
            public static readonly PropertyInfo<decimal?> MaximumAmountProperty = RegisterProperty<decimal?>(p => p.MaximumAmount);
            public decimal? MaximumAmount
            {
                get { return (GetProperty(MaximumAmountProperty)); }
                set { LoadProperty(MaximumAmountProperty, value); }
            }

            /// <summary>
            /// The invoice total net of its tax rows, or 0 when the engagement's invoice maximum
            /// bit is off, as computed in the SQL.
            /// </summary>
            public static readonly PropertyInfo<decimal> TotalAmountProperty = RegisterProperty<decimal>(p => p.TotalAmount);
            public decimal TotalAmount
            {
                get { return GetProperty(TotalAmountProperty); }
                set { LoadProperty(TotalAmountProperty, value); }
            }

            /// <summary>
            /// Filled from F_ValidFormat for the invoice.
            /// </summary>
            public static readonly PropertyInfo<bool> IsValidFormatProperty = RegisterProperty<bool>(p => p.IsValidFormat);
            public bool IsValidFormat
            {
                get { return GetProperty(IsValidFormatProperty); }
                set { LoadProperty(IsValidFormatProperty, value); }
            }

            /// <summary>
            /// Holds the invoice's own InvoiceFormatId and its description. The query has no
            /// separate credit note format column, so this is the value offered for the credit
            /// note.
            /// </summary>
            public static readonly PropertyInfo<IdentityField<System.Guid>> CreditNoteFormatProperty = RegisterProperty<IdentityField<System.Guid>>(c => c.CreditNoteFormat);
            public IdentityField<System.Guid> CreditNoteFormat
            {
                get { return GetProperty(CreditNoteFormatProperty); }
                private set { LoadProperty(CreditNoteFormatProperty, value); }
            }

            public GetInvoiceDefaultsForCreditNoteResultObject() { }

            public GetInvoiceDefaultsForCreditNoteResultObject(
                IdentityField<System.Guid> engagementId,
                IdentityField<System.Guid> billingOfficeId,
                decimal invoiceTotal,
                string status,
                string invoiceNumber,
                bool invoiceMaximum,
                decimal? maximumAmount,
                decimal totalAmount,
                bool isValidFormat,
                IdentityField<System.Guid> creditNoteFormat
                )
            {
                EngagementId = engagementId;
                BillingOfficeId = billingOfficeId;
                InvoiceTotal = invoiceTotal;
                Status = status;
                InvoiceNumber = invoiceNumber;
                InvoiceMaximum = invoiceMaximum;
                MaximumAmount = maximumAmount;
                TotalAmount = totalAmount;
                IsValidFormat = isValidFormat;
                CreditNoteFormat = creditNoteFormat;
            }
        }

        /// <summary>
        /// For strongly typed Structures
        /// </summary>
        [Serializable]
        public class GetInvoiceDefaultsForPaymenInfoResultObject : CPReadOnlyBase<GetInvoiceDefaultsForPaymenInfoResultObject>
        {
            /// <summary>
            /// Carries one row of GetInvoiceDefaultsForPaymentInfo. Only EngagementId pairs an id
            /// with a description; the billing office and customer are plain Guids. Every setter is
            /// private.
            /// </summary>
            public static readonly PropertyInfo<Guid> InvoiceIdProperty = RegisterProperty<Guid>(c => c.InvoiceId);
            public Guid InvoiceId
            {
                get { return GetProperty(InvoiceIdProperty); }
                private set { LoadProperty(InvoiceIdProperty, value); }
            }

            public static readonly PropertyInfo<IdentityField<System.Guid>> EngagementIdProperty = RegisterProperty<IdentityField<System.Guid>>(c => c.EngagementId);
            public IdentityField<System.Guid> EngagementId 
            {
                get { return GetProperty(EngagementIdProperty); }
                private set { LoadProperty(EngagementIdProperty, value); }
            }

            public static readonly PropertyInfo<Guid> BillingOfficeIdProperty = RegisterProperty<Guid>(c => c.BillingOfficeId);
            public Guid BillingOfficeId
            {
                get { return GetProperty(BillingOfficeIdProperty); }
                private set { LoadProperty(BillingOfficeIdProperty, value); }
            }

            public static readonly PropertyInfo<decimal> InvoiceTotalProperty = RegisterProperty<decimal>(c => c.InvoiceTotal);
            public decimal InvoiceTotal
            {
                get { return GetProperty(InvoiceTotalProperty); }
                private set { LoadProperty(InvoiceTotalProperty, value); }
            }

            /// <summary>
            /// Holds the raw Status code from the Invoice table, unlike the credit note result,
            /// whose Status holds a status description.
            /// </summary>
            public static readonly PropertyInfo<string> StatusProperty = RegisterProperty<string>(c => c.Status);
            public string Status
            {
                get { return GetProperty(StatusProperty); }
                private set { LoadProperty(StatusProperty, value); }
            }

            public static readonly PropertyInfo<System.Guid> CustomerIdProperty = RegisterProperty<System.Guid>(c => c.CustomerId);
            public System.Guid CustomerId
            {
                get { return GetProperty(CustomerIdProperty); }
                private set { LoadProperty(CustomerIdProperty, value); }
            }

            /// <summary>
            /// Filled from the invoice's InvoiceCurrency column.
            /// </summary>
            public static readonly PropertyInfo<string> InvoiceCurrencyProperty = RegisterProperty<string>(c => c.InvoiceCurrency);
            public string InvoiceCurrency
            {
                get { return GetProperty(InvoiceCurrencyProperty); }
                private set { LoadProperty(InvoiceCurrencyProperty, value); }
            }

            public GetInvoiceDefaultsForPaymenInfoResultObject() { }

            public GetInvoiceDefaultsForPaymenInfoResultObject(
                Guid invoiceId,
                IdentityField<System.Guid> engagementId,
                Guid billingOfficeId,
                decimal invoiceTotal,
                string status,
                System.Guid customerId,
                string invoiceCurrency
                )
            {
                InvoiceId = invoiceId;
                EngagementId = engagementId;
                BillingOfficeId = billingOfficeId;
                InvoiceTotal = invoiceTotal;
                Status = status;
                CustomerId = customerId;
                InvoiceCurrency = invoiceCurrency;
            }
        }

        /// <summary>
        /// For strongly typed Structures
        /// </summary>
        [Serializable]
        public class GetDefaultValuesForInvoiceResultObject : CPReadOnlyBase<GetDefaultValuesForInvoiceResultObject>
        {
            /// <summary>
            /// Carries the single row of daInvoice_GetDefaults, with SplitBilling and
            /// MainEngagementId computed in C# before construction. Every setter is private, so the
            /// object cannot be changed after it is built.
            /// </summary>
            public static readonly PropertyInfo<IdentityField<System.Guid>> EngagementIdProperty = RegisterProperty<IdentityField<System.Guid>>(c => c.EngagementId);
            public IdentityField<System.Guid> EngagementId
            {
                get { return GetProperty(EngagementIdProperty); }
                private set { LoadProperty(EngagementIdProperty, value); }
            }

            public static readonly PropertyInfo<IdentityField<Guid>> CustomerIdProperty = RegisterProperty<IdentityField<Guid>>(c => c.CustomerId);
            public IdentityField<Guid> CustomerId
            {
                get { return GetProperty(CustomerIdProperty); }
                private set { LoadProperty(CustomerIdProperty, value); }
            }

            public static readonly PropertyInfo<IdentityField<Guid>> BillingOfficeIdProperty = RegisterProperty<IdentityField<Guid>>(c => c.BillingOfficeId);
            public IdentityField<Guid> BillingOfficeId
            {
                get { return GetProperty(BillingOfficeIdProperty); }
                private set { LoadProperty(BillingOfficeIdProperty, value); }
            }

            /// <summary>
            /// BillingCurrency, BillingType and InvoiceLanguage are keyed by string codes and built
            /// from code and description column pairs. The other identity fields are keyed by Guid.
            /// </summary>
            public static readonly PropertyInfo<IdentityField<string>> BillingCurrencyProperty = RegisterProperty<IdentityField<string>>(c => c.BillingCurrency);
            public IdentityField<string> BillingCurrency
            {
                get { return GetProperty(BillingCurrencyProperty); }
                private set { LoadProperty(BillingCurrencyProperty, value); }
            }

            public static readonly PropertyInfo<IdentityField<string>> BillingTypeProperty = RegisterProperty<IdentityField<string>>(c => c.BillingType);
            public IdentityField<string> BillingType
            {
                get { return GetProperty(BillingTypeProperty); }
                private set { LoadProperty(BillingTypeProperty, value); }
            }

            public static readonly PropertyInfo<decimal> ExpenseBillingPercentageProperty = RegisterProperty<decimal>(c => c.ExpenseBillingPercentage);
            public decimal ExpenseBillingPercentage
            {
                get { return GetProperty(ExpenseBillingPercentageProperty); }
                private set { LoadProperty(ExpenseBillingPercentageProperty, value); }
            }

            public static readonly PropertyInfo<string> ExpenseBillingTypeProperty = RegisterProperty<string>(c => c.ExpenseBillingType);
            public string ExpenseBillingType
            {
                get { return GetProperty(ExpenseBillingTypeProperty); }
                private set { LoadProperty(ExpenseBillingTypeProperty, value); }
            }

            /// <summary>
            /// Filled from the OTPercentage column through the overtimePercentage constructor
            /// argument.
            /// </summary>
            public static readonly PropertyInfo<decimal> OvertimePercentageProperty = RegisterProperty<decimal>(c => c.OvertimePercentage);
            public decimal OvertimePercentage
            {
                get { return GetProperty(OvertimePercentageProperty); }
                private set { LoadProperty(OvertimePercentageProperty, value); }
            }

            public static readonly PropertyInfo<bool> InvoiceMaximumProperty = RegisterProperty<bool>(c => c.InvoiceMaximum);
            public bool InvoiceMaximum
            {
                get { return GetProperty(InvoiceMaximumProperty); }
                private set { LoadProperty(InvoiceMaximumProperty, value); }
            }

            public static readonly PropertyInfo<decimal?> MaximumAmountProperty = RegisterProperty<decimal?>(c => c.MaximumAmount);
            public decimal? MaximumAmount
            {
                get { return GetProperty(MaximumAmountProperty); }
                private set { LoadProperty(MaximumAmountProperty, value); }
            }

            /// <summary>
            /// Filled from the FedAudit column through the federalAudit constructor argument.
            /// </summary>
            public static readonly PropertyInfo<bool> FedAuditProperty = RegisterProperty<bool>(c => c.FedAudit);
            public bool FedAudit
            {
                get { return GetProperty(FedAuditProperty); }
                private set { LoadProperty(FedAuditProperty, value); }
            }

            /// <summary>
            /// Filled from the UseAddress column as an int.
            /// </summary>
            public static readonly PropertyInfo<int> UseAddressProperty = RegisterProperty<int>(c => c.UseAddress);
            public int UseAddress
            {
                get { return GetProperty(UseAddressProperty); }
                private set { LoadProperty(UseAddressProperty, value); }
            }

            public static readonly PropertyInfo<bool> PreventTaxChangesProperty = RegisterProperty<bool>(c => c.PreventTaxChanges);
            public bool PreventTaxChanges
            {
                get { return GetProperty(PreventTaxChangesProperty); }
                private set { LoadProperty(PreventTaxChangesProperty, value); }
            }

            public static readonly PropertyInfo<bool> TaxExemptProperty = RegisterProperty<bool>(c => c.TaxExempt);
            public bool TaxExempt
            {
                get { return GetProperty(TaxExemptProperty); }
                private set { LoadProperty(TaxExemptProperty, value); }
            }

            public static readonly PropertyInfo<bool> TaxOnRecordDateProperty = RegisterProperty<bool>(c => c.TaxOnRecordDate);
            public bool TaxOnRecordDate
            {
                get { return GetProperty(TaxOnRecordDateProperty); }
                private set { LoadProperty(TaxOnRecordDateProperty, value); }
            }

            public static readonly PropertyInfo<IdentityField<System.Guid>> WorkPerformedForProperty = RegisterProperty<IdentityField<System.Guid>>(c => c.WorkPerformedFor);
            public IdentityField<System.Guid> WorkPerformedFor
            {
                get { return GetProperty(WorkPerformedForProperty); }
                private set { LoadProperty(WorkPerformedForProperty, value); }
            }

            public static readonly PropertyInfo<string> OtherBillingInformationProperty = RegisterProperty<string>(c => c.OtherBillingInformation);
            public string OtherBillingInformation
            {
                get { return GetProperty(OtherBillingInformationProperty); }
                private set { LoadProperty(OtherBillingInformationProperty, value); }
            }

            public static readonly PropertyInfo<string> InvoiceCommentsProperty = RegisterProperty<string>(c => c.InvoiceComments);
            public string InvoiceComments
            {
                get { return GetProperty(InvoiceCommentsProperty); }
                private set { LoadProperty(InvoiceCommentsProperty, value); }
            }

            public static readonly PropertyInfo<IdentityField<System.Guid>> InvoiceFormatIdProperty = RegisterProperty<IdentityField<System.Guid>>(c => c.InvoiceFormatId);
            public IdentityField<System.Guid> InvoiceFormatId
            {
                get { return GetProperty(InvoiceFormatIdProperty); }
                private set { LoadProperty(InvoiceFormatIdProperty, value); }
            }

            public static readonly PropertyInfo<IdentityField<System.Guid>> RemitToAddressProperty = RegisterProperty<IdentityField<System.Guid>>(c => c.RemitToAddress);
            public IdentityField<System.Guid> RemitToAddress
            {
                get { return GetProperty(RemitToAddressProperty); }
                private set { LoadProperty(RemitToAddressProperty, value); }
            }

            public static readonly PropertyInfo<string> PaymentTermsProperty = RegisterProperty<string>(c => c.PaymentTerms);
            public string PaymentTerms
            {
                get { return GetProperty(PaymentTermsProperty); }
                private set { LoadProperty(PaymentTermsProperty, value); }
            }

            /// <summary>
            /// Filled from the DueDateCalc column as an int.
            /// </summary>
            public static readonly PropertyInfo<int> DueDateCalcProperty = RegisterProperty<int>(c => c.DueDateCalc);
            public int DueDateCalc
            {
                get { return GetProperty(DueDateCalcProperty); }
                private set { LoadProperty(DueDateCalcProperty, value); }
            }

            /// <summary>
            /// Not copied directly from the row: true whenever the procedure reports a main
            /// engagement, and otherwise the row's SplitBilling flag.
            /// </summary>
            public static readonly PropertyInfo<bool> SplitBillingProperty = RegisterProperty<bool>(c => c.SplitBilling);
            public bool SplitBilling
            {
                get { return GetProperty(SplitBillingProperty); }
                private set { LoadProperty(SplitBillingProperty, value); }
            }

            public static readonly PropertyInfo<decimal> SplitBillingPercentageProperty = RegisterProperty<decimal>(c => c.SplitBillingPercentage);
            public decimal SplitBillingPercentage
            {
                get { return GetProperty(SplitBillingPercentageProperty); }
                private set { LoadProperty(SplitBillingPercentageProperty, value); }
            }

            /// <summary>
            /// Either the main engagement id returned by the procedure or, when that is Guid.Empty,
            /// the engagement that was requested.
            /// </summary>
            public static readonly PropertyInfo<Guid> MainEngagementIdProperty = RegisterProperty<Guid>(c => c.MainEngagementId);
            public Guid MainEngagementId
            {
                get { return GetProperty(MainEngagementIdProperty); }
                private set { LoadProperty(MainEngagementIdProperty, value); }
            }

            public static readonly PropertyInfo<bool> PreventInvoiceDateChangesProperty = RegisterProperty<bool>(c => c.PreventInvoiceDateChanges);
            public bool PreventInvoiceDateChanges
            {
                get { return GetProperty(PreventInvoiceDateChangesProperty); }
                private set { LoadProperty(PreventInvoiceDateChangesProperty, value); }
            }

            public static readonly PropertyInfo<bool> PreventInvoiceModificationsProperty = RegisterProperty<bool>(c => c.PreventInvoiceModifications);
            public bool PreventInvoiceModifications
            {
                get { return GetProperty(PreventInvoiceModificationsProperty); }
                private set { LoadProperty(PreventInvoiceModificationsProperty, value); }
            }

            public static readonly PropertyInfo<bool> AdditionalItemProperty = RegisterProperty<bool>(c => c.AdditionalItem);
            public bool AdditionalItem
            {
                get { return GetProperty(AdditionalItemProperty); }
                private set { LoadProperty(AdditionalItemProperty, value); }
            }

            public static readonly PropertyInfo<bool> PreventPaymentDueDateChangeProperty = RegisterProperty<bool>(c => c.PreventPaymentDueDateChange);
            public bool PreventPaymentDueDateChange
            {
                get { return GetProperty(PreventPaymentDueDateChangeProperty); }
                private set { LoadProperty(PreventPaymentDueDateChangeProperty, value); }
            }

            public static readonly PropertyInfo<string> StatusDescriptionProperty = RegisterProperty<string>(c => c.StatusDescription);
            public string StatusDescription
            {
                get { return GetProperty(StatusDescriptionProperty); }
                private set { LoadProperty(StatusDescriptionProperty, value); }
            }

            public static readonly PropertyInfo<bool> UseBODailyConversionProperty = RegisterProperty<bool>(c => c.UseBODailyConversion);
            public bool UseBODailyConversion
            {
                get { return GetProperty(UseBODailyConversionProperty); }
                private set { LoadProperty(UseBODailyConversionProperty, value); }
            }

            /// <summary>
            /// Filled from the MainContact column.
            /// </summary>
            public static readonly PropertyInfo<Guid> MainContactIdProperty = RegisterProperty<Guid>(c => c.MainContactId);
            public Guid MainContactId
            {
                get { return GetProperty(MainContactIdProperty); }
                private set { LoadProperty(MainContactIdProperty, value); }
            }

            /// <summary>
            /// Filled from the AllowPrjMgrBillCont column.
            /// </summary>
            public static readonly PropertyInfo<bool> AllowProjectBillingContactProperty = RegisterProperty<bool>(c => c.AllowProjectBillingContact);
            public bool AllowProjectBillingContact
            {
                get { return GetProperty(AllowProjectBillingContactProperty); }
                private set { LoadProperty(AllowProjectBillingContactProperty, value); }
            }

            public static readonly PropertyInfo<bool> PreventWriteUpsProperty = RegisterProperty<bool>(c => c.PreventWriteUps);
            public bool PreventWriteUps
            {
                get { return GetProperty(PreventWriteUpsProperty); }
                private set { LoadProperty(PreventWriteUpsProperty, value); }
            }

            public static readonly PropertyInfo<bool> GroupByProjectResourceAndRateProperty = RegisterProperty<bool>(c => c.GroupByProjectResourceAndRate);
            public bool GroupByProjectResourceAndRate
            {
                get { return GetProperty(GroupByProjectResourceAndRateProperty); }
                private set { LoadProperty(GroupByProjectResourceAndRateProperty, value); }
            }

            public static readonly PropertyInfo<bool> TaxOnSumProperty = RegisterProperty<bool>(c => c.TaxOnSum);
            public bool TaxOnSum
            {
                get { return GetProperty(TaxOnSumProperty); }
                private set { LoadProperty(TaxOnSumProperty, value); }
            }

            public static readonly PropertyInfo<bool> AllowItemsDescriptionChangeProperty = RegisterProperty<bool>(c => c.AllowItemsDescriptionChange);
            public bool AllowItemsDescriptionChange
            {
                get { return GetProperty(AllowItemsDescriptionChangeProperty); }
                private set { LoadProperty(AllowItemsDescriptionChangeProperty, value); }
            }            

            /// <summary>
            /// The eleven contract limit settings are kept as strings exactly as read.
            /// GetAvailableContractValues returns the corresponding available values as nullable
            /// decimals.
            /// </summary>
            public static readonly PropertyInfo<string> ContractLimitAllItemsAmountProperty = RegisterProperty<string>(p => p.ContractLimitAllItemsAmount);
            public string ContractLimitAllItemsAmount
            {
                get { return GetProperty(ContractLimitAllItemsAmountProperty); }
                private set { LoadProperty(ContractLimitAllItemsAmountProperty, value); }
            }

            public static readonly PropertyInfo<string> ContractLimitTimeAmountProperty = RegisterProperty<string>(p => p.ContractLimitTimeAmount);
            public string ContractLimitTimeAmount
            {
                get { return GetProperty(ContractLimitTimeAmountProperty); }
                private set { LoadProperty(ContractLimitTimeAmountProperty, value); }
            }

            public static readonly PropertyInfo<string> ContractLimitTimeEffortProperty = RegisterProperty<string>(p => p.ContractLimitTimeEffort);
            public string ContractLimitTimeEffort
            {
                get { return GetProperty(ContractLimitTimeEffortProperty); }
                private set { LoadProperty(ContractLimitTimeEffortProperty, value); }
            }

            public static readonly PropertyInfo<string> ContractLimitRequestTimeAmountProperty = RegisterProperty<string>(p => p.ContractLimitRequestTimeAmount);
            public string ContractLimitRequestTimeAmount
            {
                get { return GetProperty(ContractLimitRequestTimeAmountProperty); }
                private set { LoadProperty(ContractLimitRequestTimeAmountProperty, value); }
            }

            public static readonly PropertyInfo<string> ContractLimitRequestTimeEffortProperty = RegisterProperty<string>(p => p.ContractLimitRequestTimeEffort);
            public string ContractLimitRequestTimeEffort
            {
                get { return GetProperty(ContractLimitRequestTimeEffortProperty); }
                private set { LoadProperty(ContractLimitRequestTimeEffortProperty, value); }
            }

            public static readonly PropertyInfo<string> ContractLimitProductAmountProperty = RegisterProperty<string>(p => p.ContractLimitProductAmount);
            public string ContractLimitProductAmount
            {
                get { return GetProperty(ContractLimitProductAmountProperty); }
                private set { LoadProperty(ContractLimitProductAmountProperty, value); }
            }

            public static readonly PropertyInfo<string> ContractLimitProductQuantityProperty = RegisterProperty<string>(p => p.ContractLimitProductQuantity);
            public string ContractLimitProductQuantity
            {
                get { return GetProperty(ContractLimitProductQuantityProperty); }
                private set { LoadProperty(ContractLimitProductQuantityProperty, value); }
            }

            public static readonly PropertyInfo<string> ContractLimitExpenseAmountProperty = RegisterProperty<string>(p => p.ContractLimitExpenseAmount);
            public string ContractLimitExpenseAmount
            {
                get { return GetProperty(ContractLimitExpenseAmountProperty); }
                private set { LoadProperty(ContractLimitExpenseAmountProperty, value); }
            }

            public static readonly PropertyInfo<string> ContractLimitExpenseQuantityProperty = RegisterProperty<string>(p => p.ContractLimitExpenseQuantity);
            public string ContractLimitExpenseQuantity
            {
                get { return GetProperty(ContractLimitExpenseQuantityProperty); }
                private set { LoadProperty(ContractLimitExpenseQuantityProperty, value); }
            }

            public static readonly PropertyInfo<string> ContractLimitFixedFeeAmountProperty = RegisterProperty<string>(p => p.ContractLimitFixedFeeAmount);
            public string ContractLimitFixedFeeAmount
            {
                get { return GetProperty(ContractLimitFixedFeeAmountProperty); }
                private set { LoadProperty(ContractLimitFixedFeeAmountProperty, value); }
            }

            public static readonly PropertyInfo<string> ContractLimitAdditionalItemsAmountProperty = RegisterProperty<string>(p => p.ContractLimitAdditionalItemsAmount);
            public string ContractLimitAdditionalItemsAmount
            {
                get { return GetProperty(ContractLimitAdditionalItemsAmountProperty); }
                private set { LoadProperty(ContractLimitAdditionalItemsAmountProperty, value); }
            }

            public static readonly PropertyInfo<bool> SelectTimeWithFixedFeeProperty = RegisterProperty<bool>(c => c.SelectTimeWithFixedFee);
            public bool SelectTimeWithFixedFee
            {
                get { return GetProperty(SelectTimeWithFixedFeeProperty); }
                private set { LoadProperty(SelectTimeWithFixedFeeProperty, value); }
            }

            public static readonly PropertyInfo<IdentityField<string>> InvoiceLanguageProperty = RegisterProperty<IdentityField<string>>(c => c.InvoiceLanguage);
            public IdentityField<string> InvoiceLanguage
            {
                get { return GetProperty(InvoiceLanguageProperty); }
                private set { LoadProperty(InvoiceLanguageProperty, value); }
            }

            public GetDefaultValuesForInvoiceResultObject() { }

            /// <summary>
            /// Parameter order mirrors the positional call in GetDefaultValuesForInvoice_Execute,
            /// so adding or moving a field means changing both places together. Adjacent bool and
            /// string parameters would accept swapped values without a compile error.
            /// </summary>
            public GetDefaultValuesForInvoiceResultObject(
                IdentityField<System.Guid> engagementId,
                IdentityField<System.Guid> customerId,
                IdentityField<System.Guid> billingOfficeId,
                IdentityField<string> billingcurrency,
                IdentityField<string> billingType,
                decimal expensePercentage,
                string expenseBillingType,
                decimal overtimePercentage,
                bool invoiceMaximum,
                decimal? maximumAmount,
                bool federalAudit,
                int useAddress,
                bool preventTaxChanges,
                bool taxExempt,
                bool taxOnRecordDate,
                IdentityField<System.Guid> workPerformedFor,
                string otherBillingInformation,
                string invoiceComments,
                IdentityField<System.Guid> invoiceFormatId,
                IdentityField<System.Guid> remitToAddress,
                string paymentTerms,
                int dueDateCalc,
                bool splitBilling,
                decimal splitBillingPercentage,
                Guid mainEngagementId,
                bool preventInvoiceDateChanges,
                bool preventInvoiceModifications,
                bool additionalItem,
                bool preventPaymentDueDateChange,
                string statusDescription,
                bool useBODailyConversion,
                Guid mainContactId,
                bool allowProjectBillingContact,
                bool preventWriteUps,
                bool groupByProjectResourceAndRate,
                bool taxOnSum,
                bool allowItemsDescriptionChange,
                string contractLimitAllItemsAmount,
                string contractLimitTimeAmount,
                string contractLimitTimeEffort,
                string contractLimitRequestTimeAmount,
                string contractLimitRequestTimeEffort,
                string contractLimitProductAmount,
                string contractLimitProductQuantity,
                string contractLimitExpenseAmount,
                string contractLimitExpenseQuantity,
                string contractLimitFixedFeeAmount,
                string contractLimitAdditionalItemsAmount,
                bool selectTimeWithFixedFee,
                IdentityField<string> invoiceLanguage
                )
            {
                EngagementId = engagementId;
                CustomerId = customerId;
                BillingOfficeId = billingOfficeId;
                BillingCurrency = billingcurrency;
                BillingType = billingType;
                ExpenseBillingPercentage = expensePercentage;
                ExpenseBillingType = expenseBillingType;
                OvertimePercentage = overtimePercentage;
                InvoiceMaximum = invoiceMaximum;
                MaximumAmount = maximumAmount;
                FedAudit = federalAudit;
                UseAddress = useAddress;
                PreventTaxChanges = preventTaxChanges;
                TaxExempt = taxExempt;
                TaxOnRecordDate = taxOnRecordDate;
                WorkPerformedFor = workPerformedFor;
                OtherBillingInformation = otherBillingInformation;
                InvoiceComments = invoiceComments;
                InvoiceFormatId = invoiceFormatId;
                RemitToAddress = remitToAddress;
                PaymentTerms = paymentTerms;
                DueDateCalc = dueDateCalc;
                SplitBilling = splitBilling;
                SplitBillingPercentage = splitBillingPercentage;
                MainEngagementId = mainEngagementId;
                PreventInvoiceDateChanges = preventInvoiceDateChanges;
                PreventInvoiceModifications = preventInvoiceModifications;
                AdditionalItem = additionalItem;
                PreventPaymentDueDateChange = preventPaymentDueDateChange;
                StatusDescription = statusDescription;
                UseBODailyConversion = useBODailyConversion;
                MainContactId = mainContactId;
                AllowProjectBillingContact = allowProjectBillingContact;
                PreventWriteUps = preventWriteUps;
                GroupByProjectResourceAndRate = groupByProjectResourceAndRate;
                TaxOnSum = taxOnSum;
                AllowItemsDescriptionChange = allowItemsDescriptionChange;
                ContractLimitAllItemsAmount = contractLimitAllItemsAmount;
                ContractLimitTimeAmount = contractLimitTimeAmount;
                ContractLimitTimeEffort = contractLimitTimeEffort;
                ContractLimitRequestTimeAmount = contractLimitRequestTimeAmount;
                ContractLimitRequestTimeEffort = contractLimitRequestTimeEffort;
                ContractLimitProductAmount = contractLimitProductAmount;
                ContractLimitProductQuantity = contractLimitProductQuantity;
                ContractLimitExpenseAmount = contractLimitExpenseAmount;
                ContractLimitExpenseQuantity = contractLimitExpenseQuantity;
                ContractLimitFixedFeeAmount = contractLimitFixedFeeAmount;
                ContractLimitAdditionalItemsAmount = contractLimitAdditionalItemsAmount;
                SelectTimeWithFixedFee = selectTimeWithFixedFee;
                InvoiceLanguage = invoiceLanguage;
            }
        }

        /// <summary>
        /// For strongly typed Structures
        /// </summary>
        [Serializable]
        public class GetProductTaxScheduleInfoResultObject : CPReadOnlyBase<GetProductTaxScheduleInfoResultObject>
        {
            /// <summary>
            /// Carries the tax schedule chosen for a product: the schedule id and name, its
            /// percentage for the date, and the effective date number. That number is 0 when tax is
            /// not taken on the record date, and all three are empty or 0 when nothing matched.
            /// </summary>
            public static readonly PropertyInfo<IdentityField<System.Guid>> TaxScheduleIdProperty = RegisterProperty<IdentityField<System.Guid>>(c => c.TaxScheduleId);
            public IdentityField<System.Guid> TaxScheduleId
            {
                get { return GetProperty(TaxScheduleIdProperty); }
                private set { LoadProperty(TaxScheduleIdProperty, value); }
            }

            public static readonly PropertyInfo<decimal> TaxSchedulePercentageProperty = RegisterProperty<decimal>(c => c.TaxSchedulePercentage);
            public decimal TaxSchedulePercentage
            {
                get { return GetProperty(TaxSchedulePercentageProperty); }
                private set { LoadProperty(TaxSchedulePercentageProperty, value); }
            }

            /// <summary>
            /// Filled from the EffectiveDateInt column.
            /// </summary>
            public static readonly PropertyInfo<int> TaxScheduleEffectiveIntProperty = RegisterProperty<int>(c => c.TaxScheduleEffectiveInt);
            public int TaxScheduleEffectiveInt
            {
                get { return GetProperty(TaxScheduleEffectiveIntProperty); }
                private set { LoadProperty(TaxScheduleEffectiveIntProperty, value); }
            }

            public GetProductTaxScheduleInfoResultObject() { }

            public GetProductTaxScheduleInfoResultObject(
                IdentityField<System.Guid> taxScheduleId,
                decimal taxSchedulePercentage,
                int taxScheduleEffectiveInt
                )
            {
                TaxScheduleId = taxScheduleId;
                TaxSchedulePercentage = taxSchedulePercentage;
                TaxScheduleEffectiveInt = taxScheduleEffectiveInt;
            }
        }

        /// <summary>
        /// For strongly typed Structures
        /// </summary>
        [Serializable]
        public class GetAvailableContractValuesResultObject : CPReadOnlyBase<GetAvailableContractValuesResultObject>
        {
            /// <summary>
            /// Each amount or quantity is nullable, and a null from the procedure row is kept as
            /// null.
            /// </summary>
            public static readonly PropertyInfo<decimal?> AvailableAllItemsAmountProperty = RegisterProperty<decimal?>(p => p.AvailableAllItemsAmount);
            public decimal? AvailableAllItemsAmount
            {
                get { return GetProperty(AvailableAllItemsAmountProperty); }
                private set { LoadProperty(AvailableAllItemsAmountProperty, value); }
            }

            public static readonly PropertyInfo<decimal?> AvailableTimeAmountProperty = RegisterProperty<decimal?>(p => p.AvailableTimeAmount);
            public decimal? AvailableTimeAmount
            {
                get { return GetProperty(AvailableTimeAmountProperty); }
                private set { LoadProperty(AvailableTimeAmountProperty, value); }
            }

            public static readonly PropertyInfo<decimal?> AvailableTimeEffortProperty = RegisterProperty<decimal?>(p => p.AvailableTimeEffort);
            public decimal? AvailableTimeEffort
            {
                get { return GetProperty(AvailableTimeEffortProperty); }
                private set { LoadProperty(AvailableTimeEffortProperty, value); }
            }

            public static readonly PropertyInfo<decimal?> AvailableRequestTimeAmountProperty = RegisterProperty<decimal?>(p => p.AvailableRequestTimeAmount);
            public decimal? AvailableRequestTimeAmount
            {
                get { return GetProperty(AvailableRequestTimeAmountProperty); }
                private set { LoadProperty(AvailableRequestTimeAmountProperty, value); }
            }

            public static readonly PropertyInfo<decimal?> AvailableRequestTimeEffortProperty = RegisterProperty<decimal?>(p => p.AvailableRequestTimeEffort);
            public decimal? AvailableRequestTimeEffort
            {
                get { return GetProperty(AvailableRequestTimeEffortProperty); }
                private set { LoadProperty(AvailableRequestTimeEffortProperty, value); }
            }

            public static readonly PropertyInfo<decimal?> AvailableProductAmountProperty = RegisterProperty<decimal?>(p => p.AvailableProductAmount);
            public decimal? AvailableProductAmount
            {
                get { return GetProperty(AvailableProductAmountProperty); }
                private set { LoadProperty(AvailableProductAmountProperty, value); }
            }

            public static readonly PropertyInfo<decimal?> AvailableProductQuantityProperty = RegisterProperty<decimal?>(p => p.AvailableProductQuantity);
            public decimal? AvailableProductQuantity
            {
                get { return GetProperty(AvailableProductQuantityProperty); }
                private set { LoadProperty(AvailableProductQuantityProperty, value); }
            }

            public static readonly PropertyInfo<decimal?> AvailableExpenseAmountProperty = RegisterProperty<decimal?>(p => p.AvailableExpenseAmount);
            public decimal? AvailableExpenseAmount
            {
                get { return GetProperty(AvailableExpenseAmountProperty); }
                private set { LoadProperty(AvailableExpenseAmountProperty, value); }
            }

            public static readonly PropertyInfo<decimal?> AvailableExpenseQuantityProperty = RegisterProperty<decimal?>(p => p.AvailableExpenseQuantity);
            public decimal? AvailableExpenseQuantity
            {
                get { return GetProperty(AvailableExpenseQuantityProperty); }
                private set { LoadProperty(AvailableExpenseQuantityProperty, value); }
            }

            public static readonly PropertyInfo<decimal?> AvailableFixedFeeAmountProperty = RegisterProperty<decimal?>(p => p.AvailableFixedFeeAmount);
            public decimal? AvailableFixedFeeAmount
            {
                get { return GetProperty(AvailableFixedFeeAmountProperty); }
                private set { LoadProperty(AvailableFixedFeeAmountProperty, value); }
            }

            public static readonly PropertyInfo<decimal?> AvailableAdditionalItemsAmountProperty = RegisterProperty<decimal?>(p => p.AvailableAdditionalItemsAmount);
            public decimal? AvailableAdditionalItemsAmount
            {
                get { return GetProperty(AvailableAdditionalItemsAmountProperty); }
                private set { LoadProperty(AvailableAdditionalItemsAmountProperty, value); }
            }

            public GetAvailableContractValuesResultObject() { }

            public GetAvailableContractValuesResultObject(
                decimal? availableAllItemsAmount,
                decimal? availableTimeAmount,
                decimal? availableTimeEffort,
                decimal? availableRequestTimeAmount,
                decimal? availableRequestTimeEffort,
                decimal? availableProductAmount,
                decimal? availableProductQuantity,
                decimal? availableExpenseAmount,
                decimal? availableExpenseQuantity,
                decimal? availableFixedFeeAmount,
                decimal? availableAdditionalItemsAmount
                )
            {
                AvailableAllItemsAmount = availableAllItemsAmount;
                AvailableTimeAmount = availableTimeAmount;
                AvailableTimeEffort = availableTimeEffort;
                AvailableRequestTimeAmount = availableRequestTimeAmount;
                AvailableRequestTimeEffort = availableRequestTimeEffort;
                AvailableProductAmount = availableProductAmount;
                AvailableProductQuantity = availableProductQuantity;
                AvailableExpenseAmount = availableExpenseAmount;
                AvailableExpenseQuantity = availableExpenseQuantity;
                AvailableFixedFeeAmount = availableFixedFeeAmount;
                AvailableAdditionalItemsAmount = availableAdditionalItemsAmount;
            }
        }

        /// <summary>
        /// For strongly typed Structures
        /// </summary>
        [Serializable]
        public class GetProjectFixedFeeLinksResultObject : CPReadOnlyBase<GetProjectFixedFeeLinksResultObject>
        {
            /// <summary>
            /// Maps each fixed fee id to the ids linked to it, in the SELECT's ascending order.
            /// Request ids share the lists with project ids, because the second branch of the
            /// SELECT aliases RequestId as ProjectId.
            /// </summary>
            public static readonly PropertyInfo<IDictionary<Guid, IList<Guid>>> ProjectsProperty = RegisterProperty<IDictionary<Guid, IList<Guid>>>(p => p.Projects);
            public IDictionary<Guid, IList<Guid>> Projects
            {
                get { return GetProperty(ProjectsProperty); }
                private set { LoadProperty(ProjectsProperty, value); }
            }

            public GetProjectFixedFeeLinksResultObject() { }

            public GetProjectFixedFeeLinksResultObject(IDictionary<Guid, IList<Guid>> projects)
            {
                // Stores the dictionary instance it is given.
                Projects = projects;
            }
        }

        #endregion


    }
}
