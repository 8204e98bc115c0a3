using System;
using System.Data.SqlServerCe;
using System.Web;

namespace Pyramid
{
	public class LogRetriever
	{
		protected byte[] GetBytes(string column, int id, out string contenttype, out string charset)
		{
			using (var c = new SqlCeConnection(Properties.Settings.Default.ConnectionString))
			{
				c.Open();
				using (var cmd = new SqlCeCommand("select contenttype, charset, " + column + " from log where id=@id", c))
				{
					cmd.Parameters.AddWithValue("@id", id);
					using (var r = cmd.ExecuteReader())
					{
						if (!r.Read())
							throw new HttpException(404, "No log entry " + id);
						contenttype = r.GetString(0);
						charset = r.GetString(1);
						var val = r.GetSqlBinary(2);
						return val.Value;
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
