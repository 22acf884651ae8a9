/*
 * Loads, for up to three country codes, each country's postal code format and validation flag as a
 * read-only list keyed by country code. GetPostalCodes packs its arguments into a criteria object,
 * and DataPortal.Fetch hands that object to the matching DataPortal_Fetch. That method joins
 * PostalCode to Country rows that are not flagged deleted and adds one pair per joined row. It
 * unlocks the list and turns events off before adding, then locks the list and turns events back
 * on afterwards.
 */
using System;
using System.Data;
using System.Data.Common;
using System.Text;
using Csla;
using Albezo.CommonServices.BO;
using Albezo.CommonServices.BO.Data;
using Microsoft.Practices.EnterpriseLibrary.Data.Sql;

namespace Albezo.CommonServices.Shared.NameValueLists
{
    /// <summary>
    /// Keys are country codes. A country with several PostalCode rows produces several pairs that
    /// share the same key, one per row.
    /// </summary>
    [Serializable]
    public class PostalCodeNameValueList : CPNameValueListBase<string, PostalCodeNameValueList.Result>
    {
        #region Criteria

        /// <summary>
        /// Carries the GetPostalCodes arguments across the data portal as registered properties.
        /// </summary>
        [Serializable()]
        protected internal class CriteriaGetPostalCodes : CPCriteriaBase<CriteriaGetPostalCodes>
        {
            #region Properties

            public static readonly PropertyInfo<string> Country1Property =
              RegisterProperty<string>(c => c.Country1);
            internal string Country1
            {
                get { return ReadProperty(Country1Property); }
                set { LoadProperty(Country1Property, value); }
            }

            public static readonly PropertyInfo<string> Country2Property =
              RegisterProperty<string>(c => c.Country2);
            internal string Country2
            {
                get { return ReadProperty(Country2Property); }
                set { LoadProperty(Country2Property, value); }
            }

            public static readonly PropertyInfo<string> Country3Property =
              RegisterProperty<string>(c => c.Country3);
            internal string Country3
            {
                get { return ReadProperty(Country3Property); }
                set { LoadProperty(Country3Property, value); }
            }

            public static readonly PropertyInfo<string> LanguageProperty =
               RegisterProperty<string>(c => c.Language);
            internal string Language
            {
                get { return ReadProperty(LanguageProperty); }
                set { LoadProperty(LanguageProperty, value); }
            }

            #endregion

            #region Constructors

            internal CriteriaGetPostalCodes()
            { /* Required by MobileFormatter */ }

            internal CriteriaGetPostalCodes(string country1,string country2, string country3, string lang)
            {
                Country1 = country1;
                Country2 = country2;
                Country3 = country3;
                Language = lang;
            }

            #endregion
        }

        #endregion

        #region Factory Methods

        /// <summary>
        /// Each code is bound as its own IN value. To ask for fewer countries, repeat a code or
        /// pass one that matches nothing. A null argument matches no row, because IN never compares
        /// equal to NULL.
        /// </summary>
        public static PostalCodeNameValueList GetPostalCodes(string country1, string country2, string country3, string lang)
        {
            return DataPortal.Fetch<PostalCodeNameValueList>(new CriteriaGetPostalCodes(country1, country2, country3, lang));
        }

        #endregion

        #region Data Access

        protected void DataPortal_Fetch(CriteriaGetPostalCodes criteria)
        {
            // The list has to be unlocked for Add, and with events off no notification fires for
            // each added row.
            this.RaiseListChangedEvents = false;
            this.IsReadOnly = false;
            SqlDatabase db = CPUtilities.CreateDatabase();
            StringBuilder sb = new StringBuilder(231);
            sb.Append(" SELECT	c.Code ");
            sb.Append(" 		, p.format ");
            sb.Append(" 		, c.PostalCodeValidation ");
            sb.Append(" FROM	PostalCode p WITH (NOLOCK) ");
            sb.Append(" 		INNER JOIN Country c WITH (NOLOCK) ON p.CountryCode = c.Code ");
            // The deleted filter sits in the inner join's ON clause, which drops those countries
            // just as a WHERE clause would.
            sb.Append(" 			AND c.Deleted = 0x0 ");
            sb.Append(" 			AND c.Code IN (@Country1,@Country2,@Country3) ");

            using (DbCommand dbCommand = CPUtilities.GetSqlStringCommand(db,sb.ToString()))
            {
                db.AddInParameter(dbCommand, "@Country1", DbType.String, criteria.Country1);
                db.AddInParameter(dbCommand, "@Country2", DbType.String, criteria.Country2);
                db.AddInParameter(dbCommand, "@Country3", DbType.String, criteria.Country3);

                using (CPSafeDataReader reader = new CPSafeDataReader(db.ExecuteReader(dbCommand)))
                {

                    while (reader.Read())
                    {
                        // Code is read twice, once as the key and once inside Result, so the value
                        // object repeats its own key.
                        this.Add(new NameValueListBase<string, PostalCodeNameValueList.Result>.NameValuePair(
                            reader.GetString("Code"),
                            new PostalCodeNameValueList.Result(
                                reader.GetString("Code"),
                                reader.GetString("format"),
                                reader.GetBoolean("PostalCodeValidation"))
                                ));
                    }
                }
            }
            // Locks the list again and turns events back on only after every row has been added.
            IsReadOnly = true;
            this.RaiseListChangedEvents = true;
        }
        #endregion



        /// <summary>
        /// Value held by each pair: the country code, the format text from PostalCode, and the
        /// PostalCodeValidation flag from Country.
        /// </summary>
        [Serializable]
        public class Result
        {
            public string Code { get; set; }
            public string format { get; set; }
            public bool PostalCodeValidation {get;set; }

            /// <summary>
            /// Copies the three values as given, with no checks, so a null code or format stays
            /// null.
            /// </summary>
            public Result(string code, string format, bool validation)
            {
                Code = code;
                this.format = format;
                PostalCodeValidation = validation;
            }

        }
    }
}
