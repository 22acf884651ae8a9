/*
 * Checks a SecurityToken against the database for feature rights and for guest access. The static
 * ValidateUserFeature and ValidateGuestAccess each build a new Validate, whose base constructor
 * reads configuration. Each then calls an instance check that opens its own connection with
 * CreateConnection and closes it with CloseConnection in finally. Errors are not turned into false
 * results; they are wrapped and thrown to the caller.
 */
using System;
using System.Data;
using System.Text;
using Microsoft.VisualBasic;


namespace Albezo.Core
{
    public class Validate : BusinessBase
    {
        public Validate()
        {
        }
        /// <summary>
        /// Returns the instance check's result. A database failure or a resource id that is not a
        /// GUID comes back as an exception.
        /// </summary>
        public static bool ValidateUserFeature(SecurityToken oToken, string sFeature)
        {
            var oVal = new Validate();
            if (oVal.ValidateFeature(oToken, sFeature))
            {
                return true;
            }
            else
            {
                return false;
            }
        }
        public static bool ValidateGuestAccess(SecurityToken oToken)
        {
            var oVal = new Validate();
            if (oVal.ValidateGuest(oToken))
            {
                return true;
            }
            else
            {
                return false;
            }
        }
        private bool ValidateFeature(SecurityToken oToken, string sFeature)
        {
            // Opened before the try, so a failure to connect is thrown without reaching the
            // finally that closes the connection.
            this.CreateConnection();

            IDbCommand oCMD = null;
            var strBulider = new StringBuilder();
            System.Data.IDataParameter oParm;
            bool blnValid = false;
            try
            {
                strBulider.Append("FindResourceFeature ");
                oCMD = oDataProvider.CreateCommand(strBulider.ToString(), oConnection);
                oCMD.CommandType = CommandType.StoredProcedure;
                oCMD.CommandTimeout = CommandTimeout;
                // oToken.ResourceId must parse as a GUID. If it does not, this throws, and the
                // finally still closes the connection.
                oDataProvider.AddParameter(oCMD, "@ResourceId", DbType.Guid, new Guid(oToken.ResourceId)).Direction = ParameterDirection.Input;
                oDataProvider.AddParameter(oCMD, "@FeatureCode", DbType.String, sFeature).Direction = ParameterDirection.Input;
                oParm = oDataProvider.AddParameter(oCMD, "@Found", DbType.Decimal);
                oParm.Direction = ParameterDirection.Output;
                try
                {
                    oCMD = oDataProvider.PrepareSP(oCMD);
                    // Only the output parameter is read; the scalar result is discarded.
                    oCMD.ExecuteScalar();
                    if (oParm != null && !Information.IsDBNull(oParm.Value))
                        blnValid = Convert.ToBoolean(oParm.Value);
                    return blnValid;
                }
                catch (Exception ex)
                {
                    // The inner and outer catches each wrap the error, so an error from executing
                    // the procedure ends up two InnerException levels down.
                    throw new Exception(ex.Message, ex);
                }
            }
            catch (Exception ex)
            {
                throw new Exception(ex.Message, ex);
            }
            finally
            {
                if (oCMD != null)
                    oCMD.Dispose();
                oParm = null;
                strBulider = null;
                oCMD = null;

                // Runs after the return inside the try as well, so each call closes the connection
                // it opened.
                this.CloseConnection();
            }
        }
        /// <summary>
        /// Returns true when a Contact row exists whose ContactId equals the token's resource id
        /// and whose Deleted is 0. The loop only records whether any row was read.
        /// </summary>
        private bool ValidateGuest(SecurityToken oToken)
        {
            this.CreateConnection();

            IDbCommand oCMD = null;
            IDataReader oDR = null;
            var strBulider = new StringBuilder();

            bool blnValid = false;
            try
            {
                strBulider.Append("Select ContactId from Contact where Deleted = 0 and ContactId = ?");
                oCMD = oDataProvider.CreateCommand(strBulider.ToString(), oConnection);
                oCMD.CommandTimeout = CommandTimeout;
                oDataProvider.AddParameter(oCMD, "@LoginId", DbType.Guid, new Guid(oToken.ResourceId));
                try
                {
                    // With CommandBehavior.CloseConnection, closing the reader also closes the
                    // connection. CloseConnection in finally then disposes it.
                    oDR = oCMD.ExecuteReader(CommandBehavior.CloseConnection);
                    try
                    {
                        while (oDR.Read())
                        {
                            blnValid = true;
                        }
                        return blnValid;
                    }
                    finally
                    {
                        if (oDR != null)
                            oDR.Close();
                    }
                }
                catch (Exception ex)
                {
                    throw new Exception(ex.Message, ex);
                }
            }
            catch (Exception ex)
            {
                throw new Exception(ex.Message, ex);
            }
            finally
            {
                if (oCMD != null)
                    oCMD.Dispose();
                strBulider = null;
                oCMD = null;
                oDR = null;

                this.CloseConnection();
            }
        }

        /// <summary>
        /// Follows the same pattern as ValidateGuest but against the Sessions table, returning true
        /// when a matching row is found. Three values from the token are bound, as a GUID, a GUID
        /// and a string.
        /// </summary>
        private bool ValidateSession(SecurityToken oToken)
        {
            this.CreateConnection();

            IDbCommand oCMD = null;
            IDataReader oDR = null;
            var strBulider = new StringBuilder();

            bool blnValid = false;
            try
            {
                strBulider.Append("Select top 1 * from Sessions where LoginId = ? and SessionId = ? and Application= ?");
                oCMD = oDataProvider.CreateCommand(strBulider.ToString(), oConnection);
                oCMD.CommandTimeout = CommandTimeout;
                oDataProvider.AddParameter(oCMD, "@LoginId", DbType.Guid, new Guid(oToken.ResourceId));
                // TokenId must also be a GUID string, or this throws before the query runs.
                oDataProvider.AddParameter(oCMD, "@SessionId", DbType.Guid, new Guid(oToken.TokenId));
                oDataProvider.AddParameter(oCMD, "@LoginType", DbType.String, oToken.Type);
                try
                {
                    oDR = oCMD.ExecuteReader(CommandBehavior.CloseConnection);
                    try
                    {
                        while (oDR.Read())
                        {
                            blnValid = true;
                        }
                        return blnValid;
                    }
                    finally
                    {
                        if (oDR != null)
                            oDR.Close();
                    }
                }
                catch (Exception ex)
                {
                    throw new Exception(ex.Message, ex);
                }
            }
            catch (Exception ex)
            {
                throw new Exception(ex.Message, ex);
            }
            finally
            {
                if (oCMD != null)
                    oCMD.Dispose();
                strBulider = null;
                oCMD = null;
                oDR = null;

                this.CloseConnection();
            }
        }
    }

}
