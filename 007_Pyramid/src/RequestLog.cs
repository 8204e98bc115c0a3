/*
 * Serves stored log entries over HTTP: each handler reads an integer id from the query string,
 * fetches one row of the log table through the shared base class, and writes the stored bytes as
 * the body. The request handler always labels the output as XML, while the response handler uses
 * the stored content type.
 */
using System;
using System.Data.SqlServerCe;
using System.Web;

namespace Pyramid
{
	public class LogRetriever
	{
		/// <summary>
		/// Returns the chosen binary column and fills in the row's content type and charset; an
		/// unknown id becomes an HTTP 404.
		/// </summary>
		protected byte[] GetBytes(string column, int id, out string contenttype, out string charset)
		{
			using (var connection = new SqlCeConnection(Properties.Settings.Default.ConnectionString))
			{
				connection.Open();
				using (var cmd = new SqlCeCommand("select contenttype, charset, " + column + " from log where id=@id", connection))
				{
					cmd.Parameters.AddWithValue("@id", id);
					using (var reader = cmd.ExecuteReader())
					{
						if (!reader.Read())
							throw new HttpException(404, "No log entry " + id);
						contenttype = reader.GetString(0);
						charset = reader.GetString(1);
						return reader.GetSqlBinary(2).Value;
					}
				}
			}
		}
	}

	public class RequestLog : LogRetriever, IHttpHandler
	{
		#region IHttpHandler members

		public bool IsReusable
		{
			get { return true; }
		}

		public void ProcessRequest(HttpContext context)
		{
			// A missing or non-numeric id makes Int32.Parse throw.
			var id = Int32.Parse(context.Request.QueryString["id"]);
			string contenttype, charset;
			context.Response.BinaryWrite(GetBytes("request", id, out contenttype, out charset));
			context.Response.ContentType = "text/xml";
			context.Response.Charset = charset;
		}

		#endregion
	}

	public class ResponseLog : LogRetriever, IHttpHandler
	{
		#region IHttpHandler members

		public bool IsReusable
		{
			// The handler keeps no per-request fields, so one instance can serve many requests.
			get { return true; }
		}

		public void ProcessRequest(HttpContext context)
		{
			var id = Int32.Parse(context.Request.QueryString["id"]);
			string contenttype, charset;
			context.Response.BinaryWrite(GetBytes("response", id, out contenttype, out charset));
			context.Response.ContentType = contenttype;
			context.Response.Charset = charset;
		}

		#endregion
	}
}
