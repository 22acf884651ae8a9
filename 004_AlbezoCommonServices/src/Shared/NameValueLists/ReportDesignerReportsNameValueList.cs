/*
 * Builds a read-only list of designer reports for an entity type, either for the action menu ("A")
 * or for profile sections ("S"). DataPortal_Fetch first asks CognosUtils for the reports available
 * to the logged-in user, keeps the rows flagged as Cognos reports, and writes their ids into a
 * small reports XML document. That XML, the user, the language and a company-profile flag then go
 * to RPT_GetDesignReportsOnProfile, whose rows become ReportResult values keyed by report name.
 * User, browser, session, language and company profile are all read from
 * ApplicationContext.GlobalContext, so those entries must be set before either factory is called.
 */
using System;
using System.Data;
using System.Data.Common;
using System.Linq;
using System.Text;
using System.Xml;
using Csla;
using Microsoft.Practices.EnterpriseLibrary.Data.Sql;
using Albezo.CommonServices.BO;
using Albezo.CommonServices.BO.Data;
using Albezo.CommonServices.Cognos;

namespace Albezo.CommonServices.Shared.NameValueLists
{
	[Serializable()]
	public class ReportDesignerReportsNameValueList : CPNameValueListBase<string, ReportDesignerReportsNameValueList.ReportResult>
	{
		#region Factory Methods
		public static ReportDesignerReportsNameValueList GetActionMenuReports(string entityType)
		{
			return DataPortal.Fetch<ReportDesignerReportsNameValueList>(new CriteriaGetReportList(entityType, "A"));
		}

		public static ReportDesignerReportsNameValueList GetProfileSectionReports(string entityType)
		{
			return DataPortal.Fetch<ReportDesignerReportsNameValueList>(new CriteriaGetReportList(entityType, "S"));
		}
		#endregion

		#region Data Access
		[Serializable()]
		protected internal class CriteriaGetReportList : CPCriteriaBase<CriteriaGetReportList>
		{
			#region Business Methods
			internal string EntityType
			{
				get { return ReadProperty<string>(EntityTypeProperty); }
				set { LoadProperty(EntityTypeProperty, value); }
			}

			internal string Type
			{
				get { return ReadProperty<string>(TypeProperty); }
				set { LoadProperty(TypeProperty, value); }
			}
			#endregion

			#region Factory Methods
			internal CriteriaGetReportList()
			{
				// required by MobileFormatter
			}

			internal CriteriaGetReportList(string entityType, string type)
			{
				EntityType = entityType;
				Type = type;
			}

			#endregion

			#region Property Declarations
			public static readonly PropertyInfo<string> EntityTypeProperty = RegisterProperty<string>(c => c.EntityType);
			public static readonly PropertyInfo<string> TypeProperty = RegisterProperty<string>(c => c.Type);
			#endregion
		}

		protected void DataPortal_Fetch(CriteriaGetReportList criteria)
		{
			RaiseListChangedEvents = false;
			IsReadOnly = false;
			DataTable reportTable = null;
			XmlDocument cognosReportList = null;
			XmlElement nextElement = null;
			XmlAttribute nextAttribute = null;

			bool bCognos = true;

			// initialize
			cognosReportList = new XmlDocument();
			// Starts from an empty root so that, with no Cognos rows, the procedure still receives
			// a well-formed document.
			cognosReportList.LoadXml("<reports/>");
			using (CognosUtils oCU = new CognosUtils())
			{
				// The GlobalContext values are converted with new Guid and a cast to bool. A
				// missing entry, or a value that is not Guid text or a boxed bool, throws here
				// before any database call.
				reportTable = oCU.GetCPReports(new Guid(ApplicationContext.GlobalContext["LoggedInUser"].ToString()), (bool)ApplicationContext.GlobalContext["IEBrowser"], new Guid(ApplicationContext.GlobalContext["SessionId"].ToString()));

				// Equals on the boxed cell compares it with true, so only rows whose CognosReport
				// cell holds boolean true are kept. False and DBNull cells are dropped.
				var list = (from r in reportTable.AsEnumerable() where r["CognosReport"].Equals(bCognos) select r).ToList<DataRow>();
				foreach (DataRow row in list)
				{
                    nextElement = cognosReportList.CreateElement("report");
					nextAttribute = cognosReportList.CreateAttribute("id");
					// Column index 2 of the CognosUtils table supplies the id. For example, two
					// kept rows give a reports root with two report children, each carrying an id
					// attribute.
					nextAttribute.Value = row[2].ToString();
					nextElement.Attributes.Append(nextAttribute);
					cognosReportList.DocumentElement.AppendChild(nextElement);
				}
			}

			var db = CPUtilities.CreateDatabase();

			using (var cmd = CPUtilities.GetStoredProcCommand(db, "RPT_GetDesignReportsOnProfile"))
			{
				db.AddInParameter(cmd, "@ResourceId", DbType.Guid, new Guid(ApplicationContext.GlobalContext["LoggedInUser"].ToString()));
				db.AddInParameter(cmd, "@Entity", DbType.String, criteria.EntityType);
				db.AddInParameter(cmd, "@Type", DbType.String, criteria.Type);
				db.AddInParameter(cmd, "@Lang", DbType.String, ApplicationContext.GlobalContext["Language"].ToString());
				// Sends 1 when the CompanyProfile entry, upper-cased without culture rules, equals
				// ITD, so "itd" and "Itd" both count. Any other value sends 0.
				db.AddInParameter(cmd, "@ITDFlag", DbType.Boolean, ApplicationContext.GlobalContext["CompanyProfile"].ToString().ToUpperInvariant() == "ITD" ? 1 : 0);
				db.AddInParameter(cmd, "@CognosReportList", DbType.String, cognosReportList.InnerXml.ToString());
                // The XML has already been copied into the parameter as a string, so the document
                // is not used for the rest of the method.
                cognosReportList = null;

				using (var dr = new CPSafeDataReader(db.ExecuteReader(cmd)))
				{
					while (dr.Read())
					{
                        // Keyed by the rpname column, which is also stored in the value as
                        // ReportName.
                        this.Add(new NameValuePair(dr.GetString("rpname"),
                            new ReportResult(
                                dr.GetGuid("ReportId"),
                                dr.GetString("rpname"),
                                dr.GetGuid("RuntimeFilterId"),
                                dr.GetBoolean("ExpandReportSection"),
                                dr.GetString("Description"),
                                dr.GetBoolean("CognosReport")
                                )));
                    }
				}
			}

			IsReadOnly = true;
			RaiseListChangedEvents = true;
		}
		#endregion

		/// <summary>
		/// Plain holder for one report row. Its constructor parameters are filled in the same order
		/// as the reader calls in DataPortal_Fetch, with the Description column passed through the
		/// lower-case description parameter.
		/// </summary>
		[Serializable()]
		public class ReportResult
		{

			public Guid ReportID
			{
				get;
				set;
			}

			public string ReportName
			{
				get;
				set;
			}

			public Guid RuntimeFilterID
			{
				get;
				set;
			}

			public bool ExpandReportSection
			{
				get;
				set;
			}

			public string Description
			{
				get;
				set;
			}

			public bool CognosReport
			{
				get;
				set;
			}

            public ReportResult(Guid ReportID, string ReportName, Guid RuntimeFilterID, bool ExpandReportSection, string description, bool CognosReport)
            {
                this.ReportID = ReportID;
                this.ReportName = ReportName;
                this.RuntimeFilterID = RuntimeFilterID;
                this.ExpandReportSection = ExpandReportSection;
                this.Description = description;
                this.CognosReport = CognosReport;
            }
        }
    }
}
