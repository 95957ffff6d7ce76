/*
 * Stores each message through a stored procedure and turns the outcome into a return code. The
 * constructor registers an event-log source that Process writes to through LogInformation and
 * LogError. The finalizer closes that log and removes the source. No exception leaves Process:
 * every failure becomes RETRY or FAIL.
 */
using System;
using System.Data;
using System.Data.SqlClient;
using System.Diagnostics;
using System.Configuration;

using SelvoNor.Interface;

namespace SelvoNor.MessageSample
{
	/// <summary>
	/// Sample message handler that stores incoming messages in the database.
	/// </summary>
	public class ExampleClass : IWebMessage
	{
		/// <summary>
		/// Null when CreateLogClass failed; the logging helpers then write nothing.
		/// </summary>
		private EventLog cLog;
		private string sSource = "SelvoNor.MessageExample";
		private string sLog = "Application";

		public ExampleClass()
		{
			CreateLogClass();
		}
		~ExampleClass() 
		{
			DeleteLogClass();
		}

		public WebMessageReturn Process(string sMessageLabel, string sMessageBody, int iAppSpecific)
		{
			//This is the sample sProcess function

			WebMessageReturn oReturn = WebMessageReturn.SUCCESS;

			try 
			{

				// The connection string is read from the SqlConnection app setting on every call.
				string sCon = ConfigurationSettings.AppSettings["SqlConnection"];
				SqlConnection thisConnection = new SqlConnection(sCon);
				SqlCommand myInsertQuery = new SqlCommand("usp_insert_webmessageorder", thisConnection);
				myInsertQuery.CommandType = CommandType.StoredProcedure;
				// Label and body are sent as VarChar of up to 500 and 5000 characters.
				myInsertQuery.Parameters.Add(new SqlParameter("@MessageLabel", SqlDbType.VarChar, 500));
				myInsertQuery.Parameters.Add(new SqlParameter("@MessageBody", SqlDbType.VarChar, 5000));
				myInsertQuery.Parameters.Add(new SqlParameter("@AppSpecific", SqlDbType.Int));
				myInsertQuery.Parameters["@MessageLabel"].Direction = ParameterDirection.Input;
				myInsertQuery.Parameters["@MessageBody"].Direction = ParameterDirection.Input;
				myInsertQuery.Parameters["@AppSpecific"].Direction = ParameterDirection.Input;
				myInsertQuery.Parameters["@MessageLabel"].Value = sMessageLabel;
				myInsertQuery.Parameters["@MessageBody"].Value = sMessageBody;
				myInsertQuery.Parameters["@AppSpecific"].Value = iAppSpecific;

				thisConnection.Open();
				try
				{
					myInsertQuery.ExecuteNonQuery();
				}
				finally
				{
					thisConnection.Close();
				}

			}
			catch (SqlException e)
			{
				// Error number 10 gives an information entry and RETRY; number 50 gives an error
				// entry and FAIL.
				if (e.Number > 16)
				{
					LogError(e.Message);
					oReturn = WebMessageReturn.FAIL;
				}
				else
				{
					LogInformation(e.Message);
					oReturn = WebMessageReturn.RETRY;
				}
			}
			catch (Exception e)
			{
				LogError(e.Message);
				oReturn = WebMessageReturn.FAIL;
			}

			return oReturn;
		}

		public void Release()
		{
			//No custom resources to release.
		}

		private void CreateLogClass()
		{
			// Create the source, if it does not already exist.
			try
			{
				// If checking or creating the source throws, cLog stays null and construction
				// still succeeds.
				if(!EventLog.SourceExists(sSource))EventLog.CreateEventSource(sSource, sLog);
				cLog = new EventLog();
				cLog.Source = sSource;
			}
			catch
			{
				cLog = null;
			}
		}

		private void DeleteLogClass()
		{
			try
			{
				//Remove the Source from the Event log
				cLog.Close();
				// Reached only when Close did not throw; a null cLog skips deletion silently.
				if (EventLog.SourceExists(sSource))EventLog.DeleteEventSource(sSource, sLog);
			}
			catch
			{
			}
		}

		private void LogInformation(string v_sMessage)
		{
			try
			{
				if (cLog != null)cLog.WriteEntry(v_sMessage, EventLogEntryType.Information);
			}
			catch
			{
			}
		}

		private void LogError(string v_sMessage)
		{
			try
			{
				if (cLog != null)cLog.WriteEntry(v_sMessage, EventLogEntryType.Error);
			}
			catch
			{
			}
		}
	}
}
