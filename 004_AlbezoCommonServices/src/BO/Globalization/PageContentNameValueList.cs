using System;
using System.Collections.Generic;
using System.Linq;
using System.Text.RegularExpressions;

using Albezo.CommonServices.Shared.CommandObjects;

using Csla;
using Csla.Core;

namespace Albezo.CommonServices.BO.Globalization
{
    /// <summary>
    ///     Represents a list of <see cref="PageContent.ToString">strings</see> based on <see cref="PageContent" />s retrieved
    ///     from the database.
    /// </summary>
    [Serializable]
    public class PageContentNameValueList : CPNameValueListBase<string, string>, IPageContentNameValueList
    {
        #region Methods - Public, Defaults, Get, Create

        /// <summary>
        ///     Gets the <see cref="IPageContentNameValueList">list of strings</see> based on the
        ///     <see cref="PageContent.ToString">strings</see> based on <see cref="PageContent">pageContents</see> retrieved from
        ///     the database from a collection of
        ///     <see cref="PageContentId">
        ///         ids
        ///     </see>
        ///     .
        /// </summary>
        /// <param name="pageContentId">
        ///     The unique identifiers of the <see cref="PageContent">pageContents</see> based on the
        ///     <see cref="PageContent.ToString">strings</see> the <see cref="IPageContentNameValueList">list</see> will represent.
        /// </param>
        /// <returns>
        ///     The <see cref="IPageContentNameValueList">list of strings</see> based on the
        ///     <see cref="PageContent.ToString">strings</see> based on <see cref="PageContent">pageContents</see> retrieved from
        ///     the database.
        /// </returns>
        public static PageContentNameValueList GetStrings(params string[] pageContentId)
        {
            // Runs the fetch through the CSLA data portal, which reaches DataPortal_Fetch with
            // these ids as the criteria; no ids gives an empty list.
            return DataPortal.Fetch<PageContentNameValueList>(new CriteriaGetStrings(pageContentId));
        }

        /// <summary>
        ///     Gets the <see cref="IPageContentNameValueList">list of strings</see> based on the
        ///     <see cref="PageContent.ToString">strings</see> based on <see cref="PageContent">pageContents</see> retrieved from
        ///     the database from a collection of
        ///     <see cref="PageContent.Id">
        ///         ids
        ///     </see>
        ///     .
        /// </summary>
        /// <param name="pageContentId">
        ///     The unique identifiers of the <see cref="PageContent">pageContents</see> based on the
        ///     <see cref="PageContent.ToString">strings</see> the <see cref="IPageContentNameValueList">list</see> will represent.
        /// </param>
        /// <returns>
        ///     The <see cref="IPageContentNameValueList">list of strings</see> based on the
        ///     <see cref="PageContent.ToString">strings</see> based on <see cref="PageContent">pageContents</see> retrieved from
        ///     the database.
        /// </returns>
        public static PageContentNameValueList GetStrings(params int[] pageContentId)
        {
            // Integer ids are turned into their decimal text, because the list is keyed by
            // strings; 12 looks up key "12".
            return GetStrings(pageContentId.Select(x => x.ToString()).ToArray());
        }


        /// <summary>
        /// The handler is added to a new portal object on each call and is called once, when the
        /// fetch finishes.
        /// </summary>
        public static void GetStringsAsync(EventHandler<DataPortalResult<PageContentNameValueList>> handler, params string[] pageContentId)
        {
            DataPortal<PageContentNameValueList> _dp = new DataPortal<PageContentNameValueList>();
            _dp.FetchCompleted += handler;
            _dp.BeginFetch(new CriteriaGetStrings(pageContentId));
        }


        /// <summary>
        ///     Gets the <see cref="IPageContentNameValueList">list of strings</see> based on the
        ///     <see cref="PageContent.ToString">strings</see> based on <see cref="PageContent">pageContents</see> retrieved from
        ///     the database from a collection of
        ///     <see cref="PageContent.Id">
        ///         ids
        ///     </see>
        ///     .
        /// </summary>
        /// <param name="pageContentId">
        ///     The unique identifiers of the <see cref="PageContent">pageContents</see> based on the
        ///     <see cref="PageContent.ToString">strings</see> the <see cref="IPageContentNameValueList">list</see> will represent.
        /// </param>
        /// <returns>
        ///     The <see cref="IPageContentNameValueList">list of strings</see> based on the
        ///     <see cref="PageContent.ToString">strings</see> based on <see cref="PageContent">pageContents</see> retrieved from
        ///     the database.
        /// </returns>
        public PageContentNameValueList GetPageContentStrings(params int[] pageContentId)
        {
            // An instance method that ignores this instance and returns a newly fetched list.
            return GetStrings(pageContentId.Select(x => x.ToString()).ToArray());
        }


        /// <summary>
        ///     Gets the <see cref="PageContent.ToString">string</see> for a <see cref="PageContent.Id">pageContent's</see>
        ///     unique identifier.
        /// </summary>
        /// <param name="pageContentId">The unique identifier of a <see cref="PageContent">pageContent</see>.</param>
        /// <returns>The <see cref="PageContent.ToString">string</see> for the <see cref="PageContent.Id">pageContent</see>.</returns>
        public string GetPageContentValue(string pageContentId)
        {
            // A key that is not found gives back the id itself, so missing texts show their key
            // instead of throwing or showing nothing.
            return ContainsKey(pageContentId) ? GetItemByKey(pageContentId).Value : pageContentId;
        }

        /// <summary>
        ///     Gets the <see cref="PageContent.ToString">string</see> for a <see cref="PageContent.Id">pageContent's</see>
        ///     unique identifier.
        /// </summary>
        /// <param name="pageContentId">The unique identifier of a <see cref="PageContent">pageContent</see>.</param>
        /// <returns>The <see cref="PageContent.ToString">string</see> for the <see cref="PageContent.Id">pageContent</see>.</returns>
        public string GetPageContentValue(int pageContentId)
        {
            return GetPageContentValue(pageContentId.ToString());
        }

        /// <summary>
        ///     Gets the <see cref="PageContent.ToString">string</see> for a <see cref="PageContent.Id">pageContent's</see>
        ///     unique identifier with replacement fields specified in the additional values.
        /// </summary>
        /// <param name="pageContentId">The unique identifier of a <see cref="PageContent">pageContent</see>.</param>
        /// <param name="fields">A collection of values to be used a replacements in the <see cref="PageContent">pageContent</see>.</param>
        /// <returns>
        ///     The <see cref="PageContent.ToString">string</see> for the <see cref="PageContent.Id">pageContent</see> with
        ///     replacements fields already set.
        /// </returns>
        public string GetPageContentValue(int pageContentId, params string[] fields)
        {
            return GetPageContentValue(pageContentId.ToString(), fields);
        }

        /// <summary>
        ///     Gets the <see cref="PageContent.ToString">string</see> for a <see cref="PageContent.Id">pageContent's</see>
        ///     unique identifier with replacement fields specified in the additional values.
        /// </summary>
        /// <param name="pageContentId">The unique identifier of a <see cref="PageContent">pageContent</see>.</param>
        /// <param name="fields">A collection of values to be used a replacements in the <see cref="PageContent">pageContent</see>.</param>
        /// <returns>
        ///     The <see cref="PageContent.ToString">string</see> for the <see cref="PageContent.Id">pageContent</see> with
        ///     replacements fields already set.
        /// </returns>
        public string GetPageContentValue(string pageContentId, params string[] fields)
        {
            // The first two fields replace ÿxÿ and ÿyÿ; the third and later fields replace ÿz1ÿ,
            // ÿz2ÿ and so on, shifted down by two unless the text has neither ÿxÿ nor ÿyÿ.
            int token = 0;
            string rtnstring = GetPageContentValue(pageContentId);
            int shift = rtnstring.IndexOf("ÿxÿ", StringComparison.Ordinal) == -1 && rtnstring.IndexOf("ÿyÿ", StringComparison.Ordinal) == -1 ? 0 : 2;
            foreach (string field in fields)
            {
                token++;
                string tokenreplace;
                switch (token)
                {
                    case 1:
                        tokenreplace = "ÿxÿ";
                        break;
                    case 2:
                        tokenreplace = "ÿyÿ";
                        break;
                    default:
                        tokenreplace = string.Format("ÿz{0}ÿ", token - shift);
                        break;
                }

                // If the text has no ÿxÿ or ÿyÿ, the first two fields fall back to ÿz1ÿ and ÿz2ÿ.
                // So in a text using only ÿzNÿ, fields 1 and 2 fill z1 and z2, and field 3 fills
                // z3 and so on.
                if (token < 3 && rtnstring.IndexOf(tokenreplace, StringComparison.Ordinal) == -1)
                    tokenreplace = string.Format("ÿz{0}ÿ", token);
                // Every occurrence of the token is replaced, and a token that is not in the text
                // leaves it unchanged. A null field removes the token.
                rtnstring = rtnstring.Replace(tokenreplace, field);
            }
            return rtnstring;
        }

        #endregion

        #region Methods - Protected, Defaults, Data Access

        /// <summary>
        ///     Fetches a list of <see cref="PageContent.ToString">strings</see> based on <see cref="PageContent">pageContents</see>.
        /// </summary>
        /// <param name="criteria">
        ///     <see cref="CriteriaGetStrings" /> The unique identifiers of the
        ///     <see cref="PageContent">pageContents</see> based on the <see cref="PageContent.ToString">strings</see> the
        ///     <see cref="IPageContentNameValueList">list</see> will represent.
        /// </param>
        protected void DataPortal_Fetch(CriteriaGetStrings criteria)
        {

            // List-changed events are turned off and the read-only lock is lifted while the list
            // is loaded. They are restored at the end, so the list is read-only after the fetch.
            RaiseListChangedEvents = false;
            IsReadOnly = false;
            var _globalization = new Albezo.CommonServices.Globalization();
            // Needs both Language and CodeId in the CSLA global context; if either is missing,
            // ToString on null throws before anything is loaded.
            var strings = _globalization.GetStrings(Csla.ApplicationContext.GlobalContext["Language"].ToString(), Csla.ApplicationContext.GlobalContext["CodeId"].ToString(), ((List<string>) criteria.PageContentId).ToArray());
            
            //build the regex that will match the entire pattern.
            // the pattern consists of 2 alphanumeric strings separates by a comman and surrounded by a ÿ symbol
            // You can use spaces between the 2 strings and the comma.
            var pattern = @"ÿ(\s*?\w+\s*?),(\s*?\w+\s*?)ÿ";
            // ECMAScript mode makes \w and \s match only ASCII, so accented letters inside a
            // ÿcode,textÿ marker stop the match, and that marker is left as it is.
            Regex rx = new Regex(pattern, RegexOptions.Multiline | RegexOptions.IgnoreCase | RegexOptions.ECMAScript);

            //Loop through each of the replacement values and run through the regex.
            foreach (System.Collections.DictionaryEntry kvp in strings)
            {
                var val = kvp.Value.ToString();

                // Each ÿcode,textÿ marker is replaced with the caption description for that code
                // and text; anything outside the markers is kept.
                val = rx.Replace(val, (match) =>
                {
                    if (match.Groups.Count == 3 && match.Groups[1].Success && match.Groups[2].Success)
                    {
                        //get the caption is match of the code id and test part.
                        var textPart = match.Groups[2].Value.Trim();

                        //if the test part value is empty, don't check for the caption description, but return an empty string regardless.
                        if (string.IsNullOrEmpty(textPart))
                        {
                            // A blank text part removes the whole marker instead of looking up a
                            // caption.
                            return textPart ?? string.Empty;
                        }

                        //get the corrisponding value for the captiondescriptions
                        var s = GetDescriptionCommand.GetCaptionDescription(match.Groups[1].Value.Trim(),textPart).Description;

                        //if the original value was all lowercase, make all the caption values lower due to replacement formatting
                        if (!char.IsLower(textPart[0])) return s;

                        // Lower-casing depends only on the first character of the text part.
                        // "name" gives a lower-case caption, while "Name" or "NAME" gives it as
                        // stored.
                        return s.ToLower();
                    }

                    //append the text so we keep any other formatting around the string.
                    return match.Value;
                });
                
                // Keys come straight from the fetched dictionary, so each id shows up once even if
                // it was asked for more than once.
                Add(new NameValuePair(kvp.Key.ToString(), val));
            }
            // Turned back on only after every entry is added; an exception earlier leaves the list
            // writable with events off.
            IsReadOnly = true;
            RaiseListChangedEvents = true;
        }
        #endregion

        #region Criteria

        /// <summary>
        ///     <see cref="CriteriaGetStrings" /> The unique identifiers of the <see cref="PageContent">pageContents</see> based on
        ///     the <see cref="PageContent.ToString">strings</see> the <see cref="IPageContentNameValueList">list</see> will
        ///     represent.
        /// </summary>
        [Serializable]
        protected internal class CriteriaGetStrings : CPCriteriaBase<CriteriaGetStrings>
        {

            internal CriteriaGetStrings()
            {

            }
            /// <summary>
            /// Initialize a new instance of <see cref="CriteriaGetStrings"/>.
            /// </summary>
            /// <param name="pageContentId">A collection of unique identifiers of <see cref="PageContent">pageContents</see> based on the <see cref="PageContent.ToString">strings</see> the <see cref="IPageContentNameValueList">list</see> will represent.</param>
            internal CriteriaGetStrings(params string[] pageContentId)
            {
                // Wrapped in a MobileList so that the criteria can be serialized through the CSLA
                // data portal.
                PageContentId = new MobileList<string>(pageContentId);
            }

            /// <summary>
            /// Metadata property for <see cref="PageContentId"/>.
            /// </summary>
            public static readonly PropertyInfo<MobileList<string>> PageContentIdProperty = RegisterProperty<MobileList<string>>(p => p.PageContentId);

            /// <summary>
            /// Gets and sets <see cref="PageContentId"/> which represents a collection of unique identifiers of <see cref="PageContent">pageContents</see> based on the <see cref="PageContent.ToString">strings</see> the <see cref="IPageContentNameValueList">list</see> will represent.
            /// </summary>
            internal MobileList<string> PageContentId
            {
                get { return ReadProperty(PageContentIdProperty); }
                set { LoadProperty(PageContentIdProperty, value); }
            }


        }

        #endregion
    }
}
