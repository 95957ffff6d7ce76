/*
 * Validates a login by calling a SQL Server stored procedure and casting its integer RETURN value
 * to LoginReturnCode. A second procedure fetches a user's name, email and last authentication
 * date. Both methods open a new connection from the connection string read once in the
 * constructor, and both pass database errors on to the caller. After a wrong-password result, and
 * only when the SecurityAudit setting is true, ValidateUserLogin creates an EventLog for the
 * configured source, writes one warning and closes it again. Any failure in that logging path is
 * swallowed.
 */
namespace CyleNor.Security
{
    using Microsoft.VisualBasic;
    using Microsoft.VisualBasic.CompilerServices;
    using System;
    using System.Configuration;
    using System.Data;
    using System.Data.SqlClient;
    using System.Diagnostics;

    public class UserSecurity
    {
        /// <summary>
        /// Read once per instance, so changes to the configuration after construction are not seen
        /// by either database method.
        /// </summary>
        private string sConnection;
        /// <summary>
        /// Null whenever creation failed, which the Log methods treat as a signal to skip writing.
        /// </summary>
        private EventLog cLog;
        private string sEventLog;
        private string sEventSource;
        private bool bLogCreated;

        public UserSecurity()
        {
            this.bLogCreated = false;
            this.sConnection = ConfigurationSettings.AppSettings["SecurityConnection"];
            this.sEventLog = ConfigurationSettings.AppSettings["EventLog"];
            this.sEventSource = ConfigurationSettings.AppSettings["EventSource"];
        }

        /// <summary>
        /// Only Source is set, which WriteEntry needs. On any failure cLog stays null, so later
        /// writes are skipped rather than thrown.
        /// </summary>
        private void CreateLogClass()
        {
            try
            {
                this.cLog = new EventLog();
                this.cLog.Source = this.sEventSource;
            }
            catch (Exception ex)
            {
                // Records the exception in the Visual Basic runtime's Err state and then clears
                // it, so the failure is swallowed.
                ProjectData.SetProjectError(ex);
                this.cLog = null;
                ProjectData.ClearProjectError();
            }
        }

        private void DeleteLogClass()
        {
            try
            {
                // Close leaves cLog pointing at the closed object. The field is set to null only
                // if Close throws, for example when cLog was already null.
                this.cLog.Close();
            }
            catch (Exception ex)
            {
                ProjectData.SetProjectError(ex);
                this.cLog = null;
                ProjectData.ClearProjectError();
            }
        }

        /// <summary>
        /// Results come back through the ref parameters. When no row matches, all three are reset
        /// to empty strings and DateTime.MinValue rather than being left as the caller passed them.
        /// </summary>
        public void GetUserInfo(string sUsername, ref string sFullName, ref string sEmailAddress, ref DateTime dtAuthDate)
        {
            SqlCommand command;
            SqlConnection connection = new SqlConnection(this.sConnection);
            command = new SqlCommand();
            try
            {
                connection.Open();
                command.CommandType = CommandType.StoredProcedure;
                command.CommandTimeout = 15;
                command.Connection = connection;
                command.CommandText = "usp_get_user_info";
                // The username is sent as a typed 64-character NVarChar parameter instead of being
                // placed in the command text.
                SqlParameter usernameParameter = new SqlParameter("@username", SqlDbType.NVarChar, 0x40) {
                    Direction = ParameterDirection.Input,
                    Value = sUsername
                };
                command.Parameters.Add(usernameParameter);
                // CloseConnection makes closing the reader also close the connection; the finally
                // block closes it as well, for when executing or reading throws. SingleRow limits
                // the read to the first matching row.
                SqlDataReader reader = command.ExecuteReader(CommandBehavior.CloseConnection | CommandBehavior.SingleRow);
                if (reader.Read())
                {
                    // Columns are read by name, so the procedure's result set must use exactly
                    // these column names.
                    sEmailAddress = Conversions.ToString(reader["EmailAddress"]);
                    sFullName = Conversions.ToString(reader["FullName"]);
                    dtAuthDate = Conversions.ToDate(reader["LastAuthenticated"]);
                }
                else
                {
                    sEmailAddress = "";
                    sFullName = "";
                    dtAuthDate = new DateTime();
                }
                reader.Close();
            }
            catch (Exception ex)
            {
                // Rethrown to the caller; nothing is written to the event log for database errors.
                ProjectData.SetProjectError(ex);
                throw ex;
            }
            finally
            {
                command.Dispose();
                connection.Close();
            }
        }

        internal void LogError(string sMessage)
        {
            try
            {
                // Skips writing when CreateLogClass did not run or failed; errors from WriteEntry
                // are also swallowed.
                if (this.cLog != null)
                {
                    this.cLog.WriteEntry(sMessage, EventLogEntryType.Error);
                }
            }
            catch (Exception ex)
            {
                ProjectData.SetProjectError(ex);
                ProjectData.ClearProjectError();
            }
        }

        internal void LogInformation(string sMessage)
        {
            try
            {
                if (this.cLog != null)
                {
                    this.cLog.WriteEntry(sMessage, EventLogEntryType.Information);
                }
            }
            catch (Exception ex)
            {
                ProjectData.SetProjectError(ex);
                ProjectData.ClearProjectError();
            }
        }

        internal void LogWarning(string sMessage)
        {
            try
            {
                // ValidateUserLogin uses this level for its audit entries.
                if (this.cLog != null)
                {
                    this.cLog.WriteEntry(sMessage, EventLogEntryType.Warning);
                }
            }
            catch (Exception ex)
            {
                ProjectData.SetProjectError(ex);
                ProjectData.ClearProjectError();
            }
        }

        /// <summary>
        /// A RETURN value outside 0–2 is still cast and passed back as an unnamed enum value
        /// instead of failing.
        /// </summary>
        public LoginReturnCode ValidateUserLogin(string sUsername, string sPassword)
        {
            SqlCommand command;
            SqlConnection connection = new SqlConnection(this.sConnection);
            command = new SqlCommand();
            LoginReturnCode functionReturnValue;
            try
            {
                connection.Open();
                command.CommandType = CommandType.StoredProcedure;
                command.CommandTimeout = 15;
                command.Connection = connection;
                command.CommandText = "usp_validate_user_login";
                SqlParameter usernameParameter = new SqlParameter("@username", SqlDbType.NVarChar, 0x40) {
                    Direction = ParameterDirection.Input,
                    Value = sUsername
                };
                command.Parameters.Add(usernameParameter);
                SqlParameter passwordParameter = new SqlParameter("@password", SqlDbType.NVarChar, 0x40) {
                    Direction = ParameterDirection.Input,
                    Value = sPassword
                };
                command.Parameters.Add(passwordParameter);
                // ReturnValue direction captures the procedure's RETURN status, which is filled in
                // only after ExecuteNonQuery completes.
                SqlParameter returnParameter = new SqlParameter("@return", SqlDbType.Int) {
                    Direction = ParameterDirection.ReturnValue
                };
                command.Parameters.Add(returnParameter);
                command.ExecuteNonQuery();
                functionReturnValue = (LoginReturnCode) Conversions.ToInteger(returnParameter.Value);
            }
            catch (Exception ex)
            {
                ProjectData.SetProjectError(ex);
                throw ex;
            }
            finally
            {
                command.Dispose();
                // Closed explicitly because this method uses no reader with CloseConnection.
                connection.Close();
            }
            // Auditing runs after the connection is closed, so the event log write holds no
            // database connection. SecurityAudit is read only after a wrong password, and it must
            // be "true" or "false" in any case, because bool.Parse throws on a missing or other
            // value.
            if ((functionReturnValue == LoginReturnCode.AccessIncorrectPassword) && bool.Parse(ConfigurationSettings.AppSettings["SecurityAudit"]))
            {
                this.CreateLogClass();
                this.LogWarning("Login Failure for user : " + sUsername);
                this.DeleteLogClass();
            }
            return functionReturnValue;
        }

        /// <summary>
        /// The numbers must match the integers usp_validate_user_login returns. Only
        /// AccessIncorrectPassword triggers the audit warning.
        /// </summary>
        public enum LoginReturnCode
        {
            AccessAuthenticated = 2,
            AccessIncorrectPassword = 1,
            AccessInvalid = 0
        }
    }
}
