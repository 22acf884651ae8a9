/*
 * Base class for ASMX web services that checks a caller's session before work proceeds. The
 * constructor needs a live HTTP request, because it sets the locale from the Accept-Language
 * header. ValidateSession routes by the ui code. P goes to ValidatePortal, which can sign in a
 * Windows-authenticated user and create a session. Other codes are checked through
 * CommonServices.Session, using a session id that GetESID takes from cookies or ASP.NET session
 * state. tmpRid and tmpSno hold the resource id and session id last used, and failures are
 * recorded in myEx rather than thrown.
 */
using System;
using System.Collections;
using System.Data;
using System.Diagnostics;
using System.Web;
using System.Web.Services;
using Microsoft.VisualBasic;

using Albezo.CommonServices;
using DataAccess = Albezo.CommonServices.DataAccess;
using Enumerations = Albezo.CommonServices.Enumerations;

namespace Albezo.Core
{
    [WebService(Namespace = "http://services.example/portfolio/")]
    [WebServiceBinding(ConformsTo = WsiProfiles.BasicProfile1_1)]
    public class ServiceBase : WebService
    {
        /// <summary>
        /// Session id last used. ValidatePortal can replace it with the id stored in the Sessions
        /// table.
        /// </summary>
        protected string tmpSno;
        /// <summary>
        /// Resource id last validated. It is set at the start of ValidateSession and can be updated
        /// by ValidatePortal.
        /// </summary>
        protected string tmpRid;
        protected Globalization oGlobal;
        protected CommonServices.CPException.CPException myEx;

        public CommonServices.CPException.CPException CPEx
        {
            get
            {
                return myEx;
            }
        }

        public ServiceBase()
        {
            tmpSno = string.Empty;
            tmpRid = string.Empty;
            myEx = new CommonServices.CPException.CPException();
            oGlobal = new Globalization();
            // HttpContext.Current is null outside a request, so constructing the service there
            // throws.
            oGlobal.CP_SetLocale(HttpContext.Current.Request.ServerVariables["HTTP_ACCEPT_LANGUAGE"]);
        }

        protected void SetSource(StackFrame sf)
        {
            myEx.SetSource(sf);
        }

        /// <summary>
        /// Returns true unless the session check fails or throws. For example, ui "G" checks with
        /// login type C, "S" or "R" check with login type R, and "p" in any case goes to
        /// ValidatePortal. Exceptions are caught, logged as InvalidSession and reported as false.
        /// </summary>
        protected bool ValidateSession(System.Web.HttpBrowserCapabilities browserCapabilities, string session, string actionResourceId, string ui, string UserAgent = "")
        {
            string strLoginType = "R";
            var oCP = new Albezo.CommonServices.Session();
            var blnValidSession = true;
            try
            {
                tmpRid = actionResourceId;
                tmpSno = session;

                // Records each parameter name with a bracketed placeholder, not the value that was
                // passed in.
                myEx.SetLog(Enumerations.CPLogLevelType.InputParameters, "session", "[session]");
                myEx.SetLog(Enumerations.CPLogLevelType.InputParameters, "actionResourceId", "[actionResourceId]");
                myEx.SetLog(Enumerations.CPLogLevelType.InputParameters, "ui", "[ui]");
                if (string.Compare(ui, "P", true) != 0)
                {
                    if (string.Compare(ui, "G", true) == 0)
                    {
                        strLoginType = "C";
                    }
                    if (oCP.ValidateSession(ui, actionResourceId, strLoginType, session, GetESID(ui)) == false)
                    {
                        blnValidSession = false;
                    }
                }
                else
                {
                    blnValidSession = ValidatePortal(browserCapabilities, actionResourceId, session, ui, UserAgent);
                }
            }
            catch (Exception ex)
            {
                blnValidSession = false;
                myEx.CopyError(ex);
                myEx.SetError((int)Enumerations.CPErrorType.InvalidSession, "", true);
            }
            return blnValidSession;
        }
        /// <summary>
        /// Chooses the session id by ui, ignoring case. S reads the CPSessionSM cookie. G prefers
        /// ASP.NET session state and, when that is empty, copies the CPSession cookie into it. Any
        /// other code reads CPSession. A missing cookie leaves the result empty.
        /// </summary>
        private string GetESID(string ui)
        {
            String tmpESID = String.Empty;
            if (string.Compare(ui,"S",true) == 0)
            {
                if (Context.Request.Cookies.Get("CPSessionSM") != null)
                    tmpESID = Context.Request.Cookies.Get("CPSessionSM").Value;
            }
            else if (string.Compare(ui,"G",true) == 0)
            {
                if (Session["CPSession"] == null)
                {
                    if (Context.Request.Cookies.Get("CPSession") != null)
                    {
                        tmpESID = Context.Request.Cookies.Get("CPSession").Value;
                        Session["CPSession"] = tmpESID;
                    }
                }
                else
                {
                    tmpESID = Convert.ToString(Session["CPSession"]);
                }
            }
            else
            {
                if (Context.Request.Cookies.Get("CPSession") != null)
                    tmpESID = Context.Request.Cookies.Get("CPSession").Value;
            }
            // For R this runs after the last branch above, so a SessionRD cookie overrides
            // CPSession.
            if (string.Compare(ui,"R",true) == 0 && Context.Request.Cookies.Get("SessionRD") != null)
                tmpESID = Context.Request.Cookies.Get("SessionRD").Value;
            return tmpESID;
        }
        /// <summary>
        /// Has two paths. With a resource id, it validates the existing session and refreshes its
        /// record. Without one, it uses the Windows logon name. An account in good standing is
        /// mapped to a resource id, its stored session id is fetched and a session key is created.
        /// If that session has expired, it is logged out and created again.
        /// </summary>
        private bool ValidatePortal(System.Web.HttpBrowserCapabilities browserCapabilities, string actionResourceId, string session, string ui, string UserAgent)
        {
            bool ReturnValue = default;
            var oCP = new Albezo.CommonServices.Session();
            var oAuth = new CommonServices.Authentication();
            string tmpRemoteUser = string.Empty;
            bool returnVal = false;
            try
            {
                if (Strings.Len(actionResourceId) > 0)
                {
                    if (oCP.ValidateSession(ui, actionResourceId, "R", session, GetESID(ui)))
                    {
                        oCP.UpdateSession("P", actionResourceId, "R", session);
                        returnVal = true;
                    }
                }
                else
                {
                    // An empty logon name, as on an anonymous request, skips the branch below and
                    // leaves the result false.
                    tmpRemoteUser = Strings.UCase(Context.Request.ServerVariables["LOGON_USER"]);
                    if (Strings.Len(tmpRemoteUser) > 0 && oAuth.GetAccountStatus(true, tmpRemoteUser) == (int)Enumerations.CPErrorType.NoError)
                    {
                        actionResourceId = oAuth.ValidateUser(tmpRemoteUser);
                        if (Strings.Len(actionResourceId) > 0)
                        {
                            tmpRid = actionResourceId;
                            tmpSno = GetSessionId(tmpRid, "R", "P");

                            // A false result from CreateSessionKey counts as success here. A true
                            // result leads on to the expiry check.
                            if (oCP.CreateSessionKey(browserCapabilities, "P", tmpRid, "R", ref tmpSno, UserAgent) == false)
                            {
                                returnVal = true;
                            }
                            else if (oCP.IsExpiredSession("P", tmpRid, "R", tmpSno))
                            {
                                oCP.LogOut(tmpSno, ui, "R", tmpRid);

                                if (oCP.CreateSessionKey(browserCapabilities, "P", tmpRid, "R", ref tmpSno, UserAgent) == false)
                                {
                                    returnVal = true;
                                }
                            }
                            else
                            {
                                oCP.UpdateSession("P", tmpRid, "R", tmpSno);
                                returnVal = true;
                            }
                            // Re-read so that tmpSno holds the id stored in the Sessions table
                            // after any new key was written.
                            tmpSno = GetSessionId(tmpRid, "R", "P");
                        }
                    }
                }
                ReturnValue = returnVal;
            }
            catch (System.Threading.ThreadAbortException)
            {
            }
            catch (Exception ex)
            {
                myEx.CopyError(ex);
                myEx.SetError((int)Enumerations.CPErrorType.InvalidSession, "", true);
            }
            finally
            {
                oCP = null;
                oAuth = null;
            }
            return ReturnValue;
        }
        /// <summary>
        /// Looks up the session id stored for a login, login type and application. sRid must be a
        /// GUID string; otherwise the Guid constructor throws, the error is logged and an empty
        /// string is returned. A value that is found is upper-cased before it is returned.
        /// </summary>
        private string GetSessionId(string sRid, string sLoginType, string sApplication)
        {
            var oField = new DataAccess.DBAccess();
            ArrayList arParms = new ArrayList();
            string strSQL = string.Empty;
            object obj = null;
            string strSession = string.Empty;
            try
            {
                strSQL = "SELECT SessionId FROM Sessions WHERE LoginId = ? AND LoginType = ? AND Application = ?";
                arParms.Add(new DataAccess.CPDBParameter("@LoginId", DbType.Guid, new System.Guid(sRid)));
                arParms.Add(new DataAccess.CPDBParameter("@LoginType", DbType.String, sLoginType));
                arParms.Add(new DataAccess.CPDBParameter("@Application", DbType.String, sApplication));
                obj = oField.ExecuteScalar(strSQL, arParms);
                if (obj != null)
                {
                    strSession = DataAccess.DBAccess.GetCPGuid(obj).ToUpper();
                }
            }
            catch (Exception ex)
            {
                myEx.CopyError(ex);
                myEx.SetError((int)Enumerations.CPErrorType.InvalidSession, "", true);
            }
            finally
            {
                # region "//Nullify DBAccess and free up memory"
                // ReleaseObjects runs whether the query succeeded or not.
                if (oField != null)
                    oField.ReleaseObjects();
                # endregion
                arParms = null;
            }
            return strSession;
        }
    }
}
