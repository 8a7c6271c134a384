/*
 * Loads page content from configuration rows keyed by a function number. Each method reads a
 * stored SQL template for that ID from one of three configuration tables, fills in placeholders,
 * runs it through DataAccessLayer and disposes the helper before returning. IDs pass through
 * SqlNumber, so only a parsed integer or NULL is joined into the SQL text. The GetBaseTitle
 * overloads differ in which of the {n} count and {0} query placeholders they fill, and in whether
 * the row count comes from the stored page size or from the caller.
 */
using System;

namespace ZENVORIA
{
			
	public enum ParameterKind
	{
		/// <summary>
		/// int 类型
		/// </summary>
		Int,
			
		/// <summary>
		/// double 类型
		/// </summary>
		Double,
			
		/// <summary>
		/// decimal 类型
		/// </summary>
		Decimal,
			
		/// <summary>
		/// 字符串
		/// </summary>
		NVarChar,
			
		/// <summary>
		/// 布尔值
		/// </summary>
		Bit
	}

	public class GetStruct
	{
		/// <summary>
		/// Trims the input and parses it as a long, returning the canonical digits, so " 42 "
		/// becomes "42". Null, empty or non-numeric text such as "4a" becomes the literal NULL, and
		/// a where clause comparing with NULL matches no row.
		/// </summary>
		private static string SqlNumber(string value)
		{
			long number;
			if(value!=null && long.TryParse(value.Trim(),out number))
				return number.ToString();
			else
				return "NULL";
		}

		/// <summary>
		/// Returns the stored select text, or "1" when the lookup yields null.
		/// </summary>
		public static string GetDataSQL(String FunctionID)
		{
			DataAccessLayer DBHelper;
			DBHelper = new DataAccessLayer();
			string rssql = DBHelper.RunSqlGetID("select SQLSelect from bw_PageInfo where FunctionID="+SqlNumber(FunctionID));
			DBHelper.Dispose();
			if(rssql!=null)
				return rssql;
			else
				return "1";
		}

		public static ZENVORIA.DataStruct.BaseTitle[] GetBaseTitle(String FunctionID)
		{
			DataAccessLayer DBHelper;
			DBHelper = new DataAccessLayer();
			// The result is indexed by column order: 0 SQL, 1 TitleCount, 2 IntroCount, 3
			// DateFormat, 4 PageSize. int.Parse throws if a count column is not numeric.
			String[] SQLs = DBHelper.RunSqlStrings("select SQLSelect,TitleCount,IntroCount,DateFormat,PageSize from bw_NewInfo where FunctionID="+SqlNumber(FunctionID));
			if(SQLs!=null)
			{
				ZENVORIA.DataStruct.BaseTitle[] Title = DBHelper.RunSqlStructBaseTitle(SQLs[0],int.Parse(SQLs[4]),int.Parse(SQLs[1]),SQLs[3],int.Parse(SQLs[2]));
				DBHelper.Dispose();
				return Title;
			}
			else
			{
				DBHelper.Dispose();
				return null;
			}
		}

		public static ZENVORIA.DataStruct.BaseTitle[] GetBaseTitle(String FunctionID,int DataCount)
		{
			DataAccessLayer DBHelper;
			DBHelper = new DataAccessLayer();
			String[] SQLs = DBHelper.RunSqlStrings("select SQLSelect,TitleCount,IntroCount,DateFormat,PageSize from bw_NewInfo where FunctionID="+SqlNumber(FunctionID));
			if(SQLs!=null)
			{
				// With DataCount 10, "select top {n} ..." becomes "select top 10 ...", and 10
				// replaces the stored page size as the count argument.
				String sqlstr = SQLs[0].Replace("{n}",DataCount.ToString());
				ZENVORIA.DataStruct.BaseTitle[] Title = DBHelper.RunSqlStructBaseTitle(sqlstr,DataCount,int.Parse(SQLs[1]),SQLs[3],int.Parse(SQLs[2]));
				DBHelper.Dispose();
				return Title;
			}
			else
			{
				DBHelper.Dispose();
				return null;
			}
		}

		public static ZENVORIA.DataStruct.BaseTitle[] GetBaseTitle(String FunctionID,String Query)
		{
			DataAccessLayer DBHelper;
			DBHelper = new DataAccessLayer();
			String[] SQLs = DBHelper.RunSqlStrings("select SQLSelect,TitleCount,IntroCount,DateFormat,PageSize from bw_NewInfo where FunctionID="+SqlNumber(FunctionID));
			if(SQLs==null)
			{
				DBHelper.Dispose();
				return null;
			}
			// Doubling quotes keeps the term inside a SQL string literal, so O'Brien becomes
			// O''Brien. A null Query throws here.
			String sqlstr = SQLs[0].Replace("{0}",Query.Replace("'","''"));
			ZENVORIA.DataStruct.BaseTitle[] Title = DBHelper.RunSqlStructBaseTitle(sqlstr,int.Parse(SQLs[4]),int.Parse(SQLs[1]),SQLs[3],int.Parse(SQLs[2]));
			DBHelper.Dispose();
			return Title;
		}

		public static ZENVORIA.DataStruct.BaseTitle[] GetBaseTitle(String FunctionID,String Query,int DataCount)
		{
			DataAccessLayer DBHelper;
			DBHelper = new DataAccessLayer();
			String[] SQLs = DBHelper.RunSqlStrings("select SQLSelect,TitleCount,IntroCount,DateFormat,PageSize from bw_NewInfo where FunctionID="+SqlNumber(FunctionID));
			if(SQLs==null)
			{
				DBHelper.Dispose();
				return null;
			}
			// {n} is replaced before {0}, so a search term that itself contains {n} stays as
			// typed.
			String sqlstr = SQLs[0].Replace("{n}",DataCount.ToString()).Replace("{0}",Query.Replace("'","''"));
			ZENVORIA.DataStruct.BaseTitle[] Title = DBHelper.RunSqlStructBaseTitle(sqlstr,DataCount,int.Parse(SQLs[1]),SQLs[3],int.Parse(SQLs[2]));
			DBHelper.Dispose();
			return Title;
		}

		public static String[] GetDetailStringsAddHit(String FunctionID,String DataID)
		{
			DataAccessLayer DBHelper;
			DBHelper = new DataAccessLayer();
			String[] SQLs = DBHelper.RunSqlStrings("select SQLSelect,AddHits from bw_DetailInfo where FunctionID="+SqlNumber(FunctionID));
			if(SQLs==null)
			{
				DBHelper.Dispose();
				return null;
			}
			else
			{
				// The stored SQL ends expecting an ID. The AddHits statement is appended after two
				// spaces with the same ID, so both are sent as one command text.
				String[] Strs = DBHelper.RunSqlStrings(SQLs[0]+SqlNumber(DataID)+"  "+SQLs[1]+SqlNumber(DataID));
				DBHelper.Dispose();
				return Strs;
			}
		}

		public static String[] GetDetailString(String FunctionID,String DataID)
		{
			DataAccessLayer DBHelper;
			DBHelper = new DataAccessLayer();
			String[] SQLs = DBHelper.RunSqlStrings("select SQLSelect,AddHits from bw_DetailInfo where FunctionID="+SqlNumber(FunctionID));
			if(SQLs==null)
			{
				DBHelper.Dispose();
				return null;
			}
			else
			{
				// Runs the detail SQL with the ID but without the AddHits statement.
				String[] Strs = DBHelper.RunSqlStrings(SQLs[0]+SqlNumber(DataID));
				DBHelper.Dispose();
				return Strs;
			}
		}


		public static string GetQueryStringInt(string name)
		{
			// When Functions.IsInt rejects the value, an error message is written and the response
			// is ended; otherwise the raw query-string text is returned.
			string DataID = System.Web.HttpContext.Current.Request.QueryString[name];
			
			if(!Functions.IsInt(DataID))
			{
				System.Web.HttpContext.Current.Response.Write(name+"参数不正确！");
				System.Web.HttpContext.Current.Response.End();
				return "";
			}
			else
				return DataID;

		}

	}

	namespace DataStruct
	{
		
		/// <summary>
		/// One list entry with every field as a string; the GetBaseTitle overloads return arrays of
		/// these.
		/// </summary>
		public struct BaseTitle
		{
			public String ID;
			public String URL;
			public String AllTitle;
			public String Title;
			public String AddedDate;
			public String Hits;
			public String ImagePath;
			public String Introduction;
		}
		public struct CusTitle
		{
			public String ID;
			public String Title;
			public String[] str;
		}

		public struct ListTitle
		{
			public String id;
			public String txt;
		}
	}
}
