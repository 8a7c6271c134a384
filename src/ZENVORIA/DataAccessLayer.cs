/*
 * Runs SQL text and stored procedures against SQL Server through one SqlCommand and its
 * SqlConnection, which every call reuses, and returns results as DataSet, DataTable, DataRow,
 * string arrays or DataStruct arrays. Each execution method first calls SetCommand, which resets
 * the error and row-count state. It then opens the connection if it is closed or broken, runs the
 * command, and closes the connection again unless a transaction is active. Failures are not
 * thrown: SetErrorMsg stores the message, rolls back any active transaction and appends a line to
 * a daily log, and the method returns null or false. Parameters stay on the shared command across
 * calls until ClearParameter or Dispose, and TranBegin must come before TranCommit or
 * TranRollBack.
 */
using System;
using System.Data;
using System.Data.SqlClient;
using System.Web;
using System.Text;
using System.Collections;
using System.IO;
using ZENVORIA.Config;
/// <summary>
/// 数据访问类
/// 包括sql及存储过程的调用，及事务的调用
/// </summary>
namespace ZENVORIA
{	
	/// <summary>
	/// 数据访问类
	/// 包括sql及存储过程的调用，及事务的调用
	/// </summary>
	public sealed class DataAccessLayer
	{    
        /// <summary>
        /// 保存错误信息的变量
        /// </summary>
		string errorMsg;
        /// <summary>
        /// 判断是否显示错误Sql语句
        /// </summary>
        static bool isShowErrorSQL;
        
		/// <summary>
		/// 反回错误信息
		/// </summary>
		public string ErrorMsg
		{
			// Holds "0" after a call that did not fail. Otherwise it holds the text built by
			// SetErrorMsg, with <BR> separators. Every SetCommand call resets it, so it describes
			// only the most recent execution.
			get { return errorMsg; }
		}

        /// <summary>
        /// 连接字符串
        /// </summary>
		public System.String cnString
		{
			// Reads and writes the connection string of the command's own connection, the one
			// opened and closed by every execution method below.
			get{ return cm.Connection.ConnectionString;}
			set{ cm.Connection.ConnectionString = value;}
		}
        /// <summary>
        /// 执行SQL语句，更新的记录数
        /// </summary>
        public int ExecuteRowCount
        { get { return  executeRowCount; }  }
        
        /// <summary>
        /// Only RunSql assigns this, from ExecuteNonQuery. Every other execution method leaves it
        /// at the 0 that SetCommand sets, so after any of them it reads 0.
        /// </summary>
        private int executeRowCount;

		/// <summary> 
		/// 回内存释放资源
		/// </summary>
		public void Dispose()
		{
			// Disposes the transaction only while one is still open, that is when neither
			// TranCommit nor TranRollBack ran. This happens before the connection is closed.
			if (isUseTrans)
				sqlTrans.Dispose();
			// Clearing the parameters and the message leaves no state from earlier calls behind
			// before the command itself is disposed.
			errorMsg = null;
			cm.Parameters.Clear();
			cm.Connection.Close();
			cm.Dispose();
		}
		/// <summary>
		/// The single command shared by every method. Its text, type, parameters and transaction
		/// are overwritten or added to on each call, so calls on one instance must run one after
		/// another.
		/// </summary>
		private SqlCommand cm ;

        /// <summary>
        /// 事务对象
        /// </summary>
		private SqlTransaction sqlTrans;
        /// <summary>
        /// 判断是否使用事务方式
        /// </summary>
		private bool isUseTrans;
		/// <summary>
		/// 默认构造函数，从配置文件中读取连接字符串
		/// </summary>
		public DataAccessLayer()
		{
		    // The connection is created from the configured Connection.ConnectionString but not
		    // opened. Each execution method opens it on demand, and TranBegin opens it for a
		    // transaction.
		    isUseTrans = false;

			cm = new SqlCommand();
			cm.Connection = new SqlConnection(Connection.ConnectionString);

			// "0" is the value that callers such as UpdateData compare against to mean "no error".
			errorMsg = "0";
			// The flag is static, so every construction turns it on for all instances. With it on,
			// SetErrorMsg appends the failing SQL text to the message.
			isShowErrorSQL = true;
		}

		
		#region 方法区

		#region 方法区内部函数
		/// <summary>
		/// 设置cm查询的语句，类型
		/// </summary>
		/// <param name="commandText"></param>
		/// <param name="commandType"></param>
		void SetCommand(string commandText, int commandType)
		{
			// Resetting here means a failure from an earlier call never shows through ErrorMsg or
			// ExecuteRowCount of a later one.
			errorMsg = "0";
			executeRowCount = 0;

			cm.CommandText = commandText;
			// Callers pass 1 for SQL text and 2 for stored procedures. Any value other than 1
			// selects StoredProcedure.
			if (commandType == 1)
				cm.CommandType = CommandType.Text;
			else
				cm.CommandType = CommandType.StoredProcedure;
		}
		/// <summary>
		/// 设置错误信息，并写入日志
		/// </summary>
		/// <param name="FunctionName">函数名</param>
		/// <param name="commandText">sql语句</param>
		/// <param name="message">错误信息</param>
		void SetErrorMsg(string FunctionName, string commandText, string message)
		{
			// For example, a failure in RunSql gives "RunSql函数出现错误。<BR>错误信息：" followed by the
			// exception message, and then the query when isShowErrorSQL is set.
			errorMsg = FunctionName + "函数出现错误。<BR>错误信息：" + message;
			if (isShowErrorSQL == true)
				 errorMsg += "<BR>查询语句：" + commandText;

			// Inside a transaction, one failed statement rolls back everything done since
			// TranBegin and clears isUseTrans. Later calls on the instance then run without a
			// transaction, each committing on its own.
			if (isUseTrans)
				TranRollBack();
			// The connection is closed here even when the caller's finally block would skip
			// closing it, because the rollback above has already cleared the transaction.
			cm.Connection.Close();
			// The command text, not the function name, goes into the log's second column. For
			// stored procedures that is the procedure name.
			addLogErr(commandText, errorMsg);

		}

        /// <summary>
        /// 写入错误日志到/log目录下
        /// </summary>
        /// <param name="SPName"></param>
        /// <param name="ErrDescribe"></param>
        public void addLogErr(string SPName, string ErrDescribe)
        {
            // Writes one file per day, named by the current date in yyyyMMdd form, in the /log
            // folder under the site root. Both the path mapping and the fallback notice need a
            // current HTTP request through HttpContext.Current.
            string filePath = HttpContext.Current.Server.MapPath("/log/" + DateTime.Now.ToString("yyyyMMdd") + ".txt");
            StringBuilder s = new StringBuilder();
            // Each log line is the timestamp, a tab, the SQL or procedure name, a tab, and the
            // message with its <BR> markers removed, ended by CRLF.
            s.Append(System.DateTime.Now.ToString());
            s.Append("\t");
            s.Append(SPName);
            s.Append("\t");
            s.Append(ErrDescribe.Replace("<BR>",""));
            s.Append("\r\n");
            StreamWriter sw = null;
            try
            {
                // Opens the file in append mode with UTF-16 encoding, so entries build up over the
                // day. If the write fails, a notice is written to the HTTP response instead of an
                // exception being raised.
                sw = new StreamWriter(filePath, true, System.Text.Encoding.Unicode);
                sw.Write(s.ToString());
            }
            catch (Exception) { HttpContext.Current.Response.Write("没有访问日志文件的权限！或日志文件只读!"); }
            finally
            {
                // The writer is closed in finally even when Write fails. It stays null only if the
                // constructor itself threw.
                if (sw != null)
                    sw.Close();
            }
        }
		#endregion


		/// <summary>
		/// 启动事务，有事务必须先调用此函数，才能调用其它事务处理，如要回滚或确认
		/// </summary>
		public void TranBegin()
		{
			// Opening the connection explicitly keeps it open across the following calls, because
			// their finally blocks skip Close while isUseTrans is true.
			cm.Connection.Open();
			sqlTrans = cm.Connection.BeginTransaction();
			// SqlCommand must carry the transaction of its connection to run while a local
			// transaction is pending. Setting it once here covers every later call, since they all
			// share cm.
			cm.Transaction = sqlTrans;
			isUseTrans = true;
		}
        /// <summary>
        /// 提交事务
        /// </summary>
		public void TranCommit()
		{
			// Needs a prior TranBegin, because sqlTrans is only assigned there.
			sqlTrans.Commit();
			isUseTrans = false;
			// Clearing the command's transaction and closing the connection return the instance to
			// plain mode. Each later call then opens and closes the connection itself.
			cm.Transaction = null;
			cm.Connection.Close();
		}

        /// <summary>
        /// 回滚事务
        /// </summary>
		public void TranRollBack()
		{
			// Also reached from SetErrorMsg when a statement fails inside a transaction. After
			// that, the caller's own TranCommit or TranRollBack would act on a transaction that
			// has already finished.
			sqlTrans.Rollback();
			isUseTrans = false;
			cm.Transaction = null;
			cm.Connection.Close();
		}

        /// <summary>
        /// 清除参数
        /// </summary>
		public void ClearParameter()
		{
			// Parameters are never removed by the execution methods, so without this call, values
			// added for one stored procedure are sent again with the next command, SQL text
			// included.
			cm.Parameters.Clear();
		}
		/// <summary>
		/// 添加int型参数给存储过程
		/// </summary>
		/// <param name="ParameterName"></param>
		/// <param name="ParameterValue"></param>
		public void addNewParameter(string ParameterName, Int32 ParameterValue)
		{
			// The declared size is 4 bytes, matching SQL int.
			cm.Parameters.Add(ParameterName, SqlDbType.Int, 4);
			cm.Parameters[ParameterName].Value = ParameterValue;
		}

		/// <summary>
		/// 添加double的参数给存储过程，8字节
		/// </summary>
		/// <param name="ParameterName"></param>
		/// <param name="ParameterValue"></param>
		public void addNewParameter(string ParameterName, double ParameterValue)
		{
			// SqlDbType.Float is SQL Server's 8-byte float, which matches the C# double.
			cm.Parameters.Add(ParameterName, SqlDbType.Float);
			cm.Parameters[ParameterName].Value = ParameterValue;
		}

		/// <summary>
		/// 添加decimal的参数给存储过程
		/// </summary>
		/// <param name="ParameterName"></param>
		/// <param name="ParameterValue"></param>
		public void addNewParameter(string ParameterName, Decimal ParameterValue)
		{
			// No precision or scale is set on the parameter.
			cm.Parameters.Add(ParameterName, SqlDbType.Decimal);
			cm.Parameters[ParameterName].Value = ParameterValue;
		}

        /// <summary>
        /// 添加string的参数给存储过程
        /// </summary>
        /// <param name="ParameterName"></param>
        /// <param name="ParameterValue"></param>
        /// <param name="size"></param>
		public void addNewParameter(string ParameterName, string ParameterValue, int size)
		{
			// The declared size sets the NVarChar length for this input value.
			cm.Parameters.Add(ParameterName, SqlDbType.NVarChar, size);
			cm.Parameters[ParameterName].Value = ParameterValue;
		}
        /// <summary>
        /// 添加string的参数给存储过程
        /// </summary>
        /// <param name="ParameterName"></param>
        /// <param name="ParameterValue"></param>
		public void addNewParameter(string ParameterName, string ParameterValue)
		{
			// Without a size the value is sent as the legacy Text type, not NVarChar.
			cm.Parameters.Add(ParameterName, SqlDbType.Text);
			cm.Parameters[ParameterName].Value = ParameterValue;
		}

		/// <summary>
		///  添加bool的参数给存储过程
		/// </summary>
		/// <param name="ParameterName"></param>
		/// <param name="ParameterValue"></param>
		public void addNewParameter(string ParameterName, bool ParameterValue)
		{
			cm.Parameters.Add(ParameterName, SqlDbType.Bit);
			cm.Parameters[ParameterName].Value = ParameterValue;
		}
		/// <summary>
		/// 添加等待输出类型参数到存储过程中
		/// </summary>
		/// <param name="ParameterName"></param>
		/// <param name="kind"></param>
		public void addNewParameter(string ParameterName, ParameterKind kind)
		{
			// Declares an output parameter whose value the procedure fills. Read it with
			// getParameter after RunStore.
			switch (kind)
			{
				case ParameterKind.Int:
					cm.Parameters.Add(ParameterName, SqlDbType.Int);
					break;
				case ParameterKind.Double:
					cm.Parameters.Add(ParameterName, SqlDbType.Float);
					break;
				case ParameterKind.Decimal:
					cm.Parameters.Add(ParameterName, SqlDbType.Decimal);
					break;
				case ParameterKind.NVarChar:
					// NVarChar output values are given room for 4000 characters.
					cm.Parameters.Add(ParameterName, SqlDbType.NVarChar, 4000);
					break;
				case ParameterKind.Bit:
					cm.Parameters.Add(ParameterName, SqlDbType.Bit);
					break;
			}
			// The parameter is looked up by name after the switch adds it, so the direction
			// applies to whichever case ran.
			cm.Parameters[ParameterName].Direction = ParameterDirection.Output;
		}
		/// <summary>
		/// 从存储过程中返回参数
		/// </summary>
		/// <param name="ParameterIndex">序号</param>
		/// <returns>对应的数值</returns>
		public string getParameter(int ParameterIndex)
		{
			// The index is the position in the order parameters were added. A database NULL comes
			// back as DBNull, which turns into an empty string.
			return cm.Parameters[ParameterIndex].Value.ToString();
		}
		/// <summary>
		/// 从存储过程中返回参数
		/// </summary>
		/// <param name="ParameterName">名称</param>
		/// <returns>对应的数值</returns>
		public string getParameter(string ParameterName)
		{
			return cm.Parameters[ParameterName].Value.ToString();
		}
		/// <summary>
		/// 给参数赋值
		/// </summary>
		/// <param name="ParameterIndex">参数序号</param>
		/// <param name="parameterValue">赋予的值</param>
		public void setParameter(int ParameterIndex, string parameterValue)
		{
			// The value is stored as a string, and the parameter keeps the SqlDbType it was
			// declared with. Conversion to that type happens when the command executes.
			cm.Parameters[ParameterIndex].Value = parameterValue;
		}
		/// <summary>
		/// 给参数赋值
		/// </summary>
		/// <param name="ParameterName">参数名称</param>
		/// <param name="parameterValue">赋予的值</param>
		public void setParameter(string ParameterName, string parameterValue)
		{
			cm.Parameters[ParameterName].Value = parameterValue;
		}


		/// <summary>
		/// 运行SQL存储过程，返回sql data.set对象.
		/// </summary>
        /// <param name="StoredProcedureName">存储过程名称</param>
        public DataSet RunStoreDataSet(string StoredProcedureName)
        {
            // Fill opens the connection itself when it is closed and closes it again afterwards.
            // Inside a transaction, the connection TranBegin opened stays open, so no explicit
            // Open or Close is needed here.
            SetCommand(StoredProcedureName, 2);
            SqlDataAdapter objAdapter = new SqlDataAdapter(cm);
            try
            {
               
                DataSet Temp = new DataSet();
                // Every result set the procedure returns becomes one table in the DataSet.
                objAdapter.Fill(Temp);
                return Temp;
            }
            catch (Exception exp) { SetErrorMsg("RunStoreDataSet", StoredProcedureName, exp.Message); return null; }
            finally
            {
                // Only the adapter is disposed. The shared command it wraps stays in use for later
                // calls.
                objAdapter.Dispose();
            }
		}
        /// <summary>
        /// 运行SQL存储过程，返回DataTable对象.
        /// </summary>
        /// <param name="StoredProcedureName">存储过程名称</param>
        public DataTable RunStoreDataTable(string StoredProcedureName)
        {            
            // Same flow as RunStoreDataSet, except the result lands in one DataTable.
            SetCommand(StoredProcedureName, 2);
            SqlDataAdapter objAdapter = new SqlDataAdapter(cm);
            try
            {
               
                DataTable Temp = new DataTable();
                objAdapter.Fill(Temp);
                return Temp;
            }
            catch (Exception exp) { SetErrorMsg("RunStoreDataTable", StoredProcedureName, exp.Message); return null; }
            finally
            {
                objAdapter.Dispose();
            }
		}

		/// <summary>
		/// 运行SQL存储过程。
		/// </summary>
		/// <param name="StoredProcedureName">存储过程名称</param>
		public void RunStore(string StoredProcedureName)
		{
			// Any output parameters can be read with getParameter after this returns.
			// ExecuteRowCount stays 0 here, because this method does not record the affected-row
			// count.
			SetCommand(StoredProcedureName, 2);
            try
            {
                // The connection is reopened only when it is closed or broken, so an open
                // transaction connection is reused as it is.
                if (cm.Connection.State == System.Data.ConnectionState.Broken || cm.Connection.State == System.Data.ConnectionState.Closed)
                    cm.Connection.Open();
                cm.ExecuteNonQuery();
            }
            catch (Exception exp) { SetErrorMsg("RunStore", StoredProcedureName, exp.Message); }
            finally{ if (isUseTrans == false) cm.Connection.Close(); }
		}



        /// <summary>
        /// 运行Sql语句，返回Hbs BaseTitle类型对象
        /// </summary>
        /// <param name="SQL"></param>
        /// <param name="SQLForCount">计数，返回数据的数量</param>
        /// <param name="TitleCount"></param>
        /// <param name="DateFormat"></param>
        /// <param name="IntroCount"></param>
        /// <returns></returns>
        /// 
        public DataStruct.BaseTitle[] RunSqlStructBaseTitle(string SQL,string SQLForCount,int TitleCount,string DateFormat,int IntroCount)
        {
            // Runs the count query through RunSqlGetID first and uses its result to size the
            // result array. A null result (no row or a failed query) returns null. int.Parse runs
            // outside any try, so a non-numeric count raises an exception to the caller.
            string DataCount = RunSqlGetID(SQLForCount);
            if (DataCount == null) return null;
            int count = int.Parse(DataCount);
            if (count < 1) return null;
            return RunSqlStructBT(SQL,count, TitleCount, DateFormat, IntroCount);
        }


        /// <summary>
        /// 运行Sql语句，返回Hbs BaseTitle类型对象
        /// </summary>
        /// <param name="SQL"></param>
        /// <param name="DataCount">数据数量</param>
        /// <param name="TitleCount"></param>
        /// <param name="DateFormat"></param>
        /// <param name="IntroCount"></param>
        /// <returns></returns>
        /// 
        public DataStruct.BaseTitle[] RunSqlStructBaseTitle(string SQL, int DataCount, int TitleCount, string DateFormat, int IntroCount)
        {
            // Overload for callers who already know how many rows to read. A count below 1 returns
            // null without touching the database.
            if (DataCount < 1) return null;
            return RunSqlStructBT(SQL,DataCount, TitleCount, DateFormat, IntroCount);
        }
        
        /// <summary>
        /// 运行Sql语句，返回Hbs BaseTitle类型对象
        /// </summary>
        /// <param name="SQL"></param>
        /// <param name="DataCount"></param>
        /// <param name="TitleCount"></param>
        /// <param name="DateFormat"></param>
        /// <param name="IntroCount"></param>
        /// <returns></returns>
        private DataStruct.BaseTitle[] RunSqlStructBT(string SQL, int DataCount, int TitleCount, string DateFormat, int IntroCount)
        {
                // Expects columns in this order: 0 ID, 1 URL, 2 title, 3 date, 4 hits, 5 image
                // path, 6 introduction. Reading stops at DataCount rows or when the reader runs
                // out. For example, DataCount 3 with 5 rows fills three slots, and DataCount 3
                // with 2 rows leaves the last slot at its default values.
                SetCommand(SQL, 1);
				try
				{
					if (cm.Connection.State == System.Data.ConnectionState.Broken || cm.Connection.State == System.Data.ConnectionState.Closed)
						cm.Connection.Open();

					// Fields are assigned to the array elements in place, so slots that no row
					// reaches keep their default field values.
					DataStruct.BaseTitle[] titles = new DataStruct.BaseTitle[DataCount];
					using SqlDataReader Temp = cm.ExecuteReader();
					int i = 0; while (i < DataCount && Temp.Read())
					{
						titles[i].ID = Temp[0].ToString();
						titles[i].URL = Temp[1].ToString();
						// AllTitle always keeps the full text. Title is passed through
						// Functions.strCal with TitleCount unless the count is 0.
						if (TitleCount == 0)
						{
							titles[i].AllTitle = Temp[2].ToString();
							titles[i].Title = Temp[2].ToString();
						}
						else
						{
							titles[i].AllTitle = Temp[2].ToString();
							titles[i].Title = Functions.strCal(Temp[2].ToString(), TitleCount);
						}
						// An empty DateFormat keeps the column's own string form. Otherwise the
						// value is parsed with DateTime.Parse and reformatted, for example with
						// "yyyy-MM-dd", and a value that fails to parse sends the whole call to
						// the catch block, returning null.
						if (DateFormat.Length == 0)
							titles[i].AddedDate = Temp[3].ToString(); 
						else
							titles[i].AddedDate = DateTime.Parse(Temp[3].ToString()).ToString(DateFormat);

						titles[i].Hits = Temp[4].ToString();
						titles[i].ImagePath = Temp[5].ToString();

						// The same rule as the title: IntroCount 0 keeps the full introduction,
						// and any other value passes it through Functions.strCal.
						if (IntroCount == 0)
							titles[i].Introduction = Temp[6].ToString();
						else
							titles[i].Introduction = Functions.strCal(Temp[6].ToString(), IntroCount);

						i++;
					}
					return titles;
				}
				catch (Exception exp) { SetErrorMsg("RunSqlStructBT", SQL, exp.Message); return null; }
				finally { if (isUseTrans == false) cm.Connection.Close(); }            
        }

        /// <summary>
        /// 运行Sql语句，返回Hbs ListTitle类型对象
        /// </summary>
        /// <param name="SQL"></param>
        /// <param name="SQLForCount">运行计数</param>
        /// <returns></returns>
        /// 
        public DataStruct.ListTitle[] RunSqlStructListTitle(string SQL,string SQLForCount )
        {
            // Same count-first flow as RunSqlStructBaseTitle: a null count result returns null,
            // and a count below 1 returns null.
            string DataCount = RunSqlGetID(SQLForCount);
            if (DataCount == null) return null; 
            int count = int.Parse(DataCount);
            if (count < 1) return null; 
            return RunSqlStructLT(SQL,count);
        }


        /// <summary>
        /// 运行Sql语句，返回Hbs ListTitle类型对象
        /// </summary>
        /// <param name="SQL"></param>
        /// <param name="DataCount"></param>
        /// <returns></returns>
        /// 
        public DataStruct.ListTitle[] RunSqlStructListTitle(string SQL, int DataCount)
        {
            // Overload with a known row count. It only rejects counts below 1.
            if (DataCount < 1) return null;  
            return RunSqlStructLT(SQL, DataCount);
        }
        /// <summary>
        /// 运行Sql语句，返回Hbs ListTitle类型对象
        /// </summary>
        /// <param name="SQL"></param>
        /// <param name="DataCount"></param>
        /// <returns></returns>
        private DataStruct.ListTitle[] RunSqlStructLT(string SQL, int DataCount)
        {
            // Reads column 0 into id and column 1 into txt for at most DataCount rows. Slots past
            // the last row read keep their defaults.
            SetCommand(SQL, 1);
            try
            {
                if (cm.Connection.State == System.Data.ConnectionState.Broken || cm.Connection.State == System.Data.ConnectionState.Closed)
                    cm.Connection.Open();

                DataStruct.ListTitle[] titles = new DataStruct.ListTitle[DataCount];

                using SqlDataReader Temp = cm.ExecuteReader();
                int i = 0;
                while (i < DataCount && Temp.Read())
                {
                    titles[i].id = Temp[0].ToString();
                    titles[i].txt = Temp[1].ToString();
                    i++;
                }
                return titles;
            }
             catch (Exception exp) { SetErrorMsg("RunSqlStrs", SQL, exp.Message); return null; }
            finally { if (isUseTrans == false) cm.Connection.Close(); }            
        }

        /// <summary>
        /// 运行Sql语句，返回Hbs CusTitle类型对象
        /// </summary>
        /// <param name="SQL"></param>
        /// <param name="SQLForCount"></param>
        /// <returns></returns>
        /// 
        public DataStruct.CusTitle[] RunSqlStructCusTitle(string SQL, string SQLForCount)
        {
            // Count-first entry point for CusTitle, with the same null and below-1 rules as the
            // other struct readers.
            string DataCount = RunSqlGetID(SQLForCount);
            if (DataCount == null) return null;
            int count = int.Parse(DataCount);
            if (count < 1) return null;
            return RunSqlStructCT(SQL, count);
        }


        /// <summary>
        /// 运行Sql语句，返回Hbs CusTitle类型对象
        /// </summary>
        /// <param name="SQL"></param>
        /// <param name="DataCount"></param>
        /// <returns></returns>
        /// 
        public DataStruct.CusTitle[] RunSqlStructCusTitle(string SQL, int DataCount)
        {
            // Known-count overload. A count below 1 returns null.
            if (DataCount < 1) return null;
            return RunSqlStructCT(SQL, DataCount);
        }
        /// <summary>
        /// 运行Sql语句，返回Hbs CusTitle类型对象
        /// </summary>
        /// <param name="SQL"></param>
        /// <param name="DataCount"></param>
        /// <returns></returns>
        private DataStruct.CusTitle[] RunSqlStructCT(string SQL, int DataCount)
        {
            // Column 0 goes to ID and column 1 to Title, and every remaining column is copied in
            // order into str.
            SetCommand(SQL, 1);
            try
            {
                if (cm.Connection.State == System.Data.ConnectionState.Broken || cm.Connection.State == System.Data.ConnectionState.Closed)
                    cm.Connection.Open();

                DataStruct.CusTitle[] titles = new DataStruct.CusTitle[DataCount];
                
                using SqlDataReader Temp = cm.ExecuteReader();
                int i = 0;
                // For example, a query with 5 columns gives n = 3, so str holds columns 2, 3 and 4
                // for each row.
                int n = Temp.FieldCount - 2;
                while (i < DataCount && Temp.Read())
                {
                    titles[i].ID = Temp[0].ToString();
                    titles[i].Title = Temp[1].ToString();
                    titles[i].str = new string[n];
                    for (int j = 0; j < n; j++)
                        titles[i].str[j] = Temp.GetValue(j + 2).ToString();
                    i++;
                }
                return titles;
            }
            catch (Exception exp) { SetErrorMsg("RunSqlStrs", SQL, exp.Message); return null; }
            finally { if (isUseTrans == false) cm.Connection.Close(); }
        }

        /// <summary>
        /// 运行Sql语句，返回DataSet
        /// </summary>
        /// <param name="SQL"></param>
        /// <returns></returns>
        public DataSet RunSqlDataSet(string SQL)
        {
            // Runs SQL text through an adapter. Each result set of the batch becomes one table of
            // the DataSet.
            SetCommand(SQL, 1);
            SqlDataAdapter objAdapter = new SqlDataAdapter(cm);
            try
            {
                DataSet Temp = new DataSet();
                objAdapter.Fill(Temp);
                return Temp;
            }
            catch (Exception exp) { SetErrorMsg("RunSqlDataSet", SQL, exp.Message); return null; }
            finally
            {
                objAdapter.Dispose();
            }
		}

        /// <summary>
        /// 返回dataTable
        /// </summary>
        /// <param name="SQL"></param>
        /// <returns></returns>
        public DataTable RunSqlDataTable(string SQL)
        {
            // Like RunSqlDataSet, but fills a single DataTable.
            SetCommand(SQL, 1);
            SqlDataAdapter objAdapter = new SqlDataAdapter(cm);
            try
            {
                DataTable Temp = new DataTable();
                objAdapter.Fill(Temp);
                return Temp;
            }
            catch (Exception exp) { SetErrorMsg("RunSqlDataTable", SQL, exp.Message); return null; }
            finally
            {
                objAdapter.Dispose();
            }
        }

        /// <summary>
        /// 返回一行DataRow
        /// </summary>
        /// <param name="SQL"></param>
        /// <returns>返回的行</returns>
        public DataRow RunSqlDataRow(string SQL)
        {
            // Returns the first row of the result. The row stays attached to its DataTable. An
            // empty result returns null, the same as a failure, and only ErrorMsg tells the two
            // apart.
            SetCommand(SQL, 1);
            SqlDataAdapter objAdapter = new SqlDataAdapter(cm);
            try
            {
                DataTable dt = new DataTable();
                objAdapter.Fill(dt);
                if (dt.Rows.Count > 0)
                    return dt.Rows[0];
                return null;
            }
            catch (Exception exp) { SetErrorMsg("RunSqlDataRow", SQL, exp.Message); return null; }
            finally
            {
                objAdapter.Dispose();
            }
        }

        /// <summary>
        /// 运行SQL语句
        /// </summary>
        /// <param name="SQL"></param>
        /// <returns></returns>
        public string[] RunSqlStrings(string SQL)
		{
			// Reads only the first row, with SingleRow behavior, and returns every column of it as
			// a string in column order. No row gives null.
			SetCommand(SQL, 1);
			try
			{
			if (cm.Connection.State == System.Data.ConnectionState.Broken || cm.Connection.State == System.Data.ConnectionState.Closed)
				cm.Connection.Open();
				
			using SqlDataReader Temp = cm.ExecuteReader(CommandBehavior.SingleRow);
			if (Temp.Read() == true)
			{
				int fieldCount = Temp.FieldCount;
				string[] strs = new string[fieldCount];
				for (int i = 0; i < fieldCount; i++)
					strs[i] = Temp.GetValue(i).ToString();

				return strs;
			}
			else
				{Temp.Close(); return null;}
			}
			catch (Exception exp) { SetErrorMsg("RunSqlStrs", SQL, exp.Message); return null; }
			finally { if (isUseTrans == false) cm.Connection.Close(); }
		}

        /// <summary>
        /// 运行Sql语句，返回字符串数组
        /// </summary>
        /// <param name="SQL"></param>
        /// <param name="SQLForCount">传入的数量查询</param>
        /// <returns></returns>
        public string[] RunSqlStringsByRow(string SQL,string SQLForCount)
        {
            // The second argument is either a literal integer, used directly as the row limit, or
            // a query whose first value gives the limit. For example, "10" reads at most 10 rows,
            // while a count query is run through RunSqlGetID first.
            int dataCount = 0;
            if (Functions.IsInt(SQLForCount))
                dataCount = int.Parse( SQLForCount);
            else
            {
                string count = RunSqlGetID(SQLForCount);
                if (count == null) return null;
                dataCount = int.Parse(count);
            }
            // A limit below 1 returns null before the main query runs.
            if (dataCount < 1) return null;
            
            SetCommand(SQL, 1);
			try
			{
                if (cm.Connection.State == System.Data.ConnectionState.Broken || cm.Connection.State == System.Data.ConnectionState.Closed)
                    cm.Connection.Open();

                // The array is sized to the limit, so with fewer rows than that its trailing
                // entries stay null.
                string[] strs = new string[dataCount];
                using SqlDataReader Temp = cm.ExecuteReader();
                int i = 0;
                while (i < dataCount && Temp.Read())
                {
                    strs[i] = Temp[0].ToString();
                    i++;
                }
                return strs;
            }
			catch (Exception exp) { SetErrorMsg("RunSqlStrs", SQL, exp.Message); return null; }
			finally { if (isUseTrans == false) cm.Connection.Close(); }
        }


     /// <summary>
     /// 运行Sql语句，返回第一列的字符串数组
     /// </summary>
     /// <param name="SQL"></param>
     /// <returns></returns>
        public string[] RunSqlStringsByRow(string SQL)
        {
            // Reads column 0 of every row with no preset limit. Values are gathered in a list
            // first because the row count is unknown until the reader is exhausted.
            SetCommand(SQL, 1);
			try
			{
                if (cm.Connection.State == System.Data.ConnectionState.Broken || cm.Connection.State == System.Data.ConnectionState.Closed)
                    cm.Connection.Open();

                using SqlDataReader Temp = cm.ExecuteReader();
                System.Collections.IList IL = new System.Collections.ArrayList();
                while (Temp.Read())
                    IL.Add(Temp[0].ToString());
                string[] strs = new string[IL.Count];
                IL.CopyTo(strs, 0);
                // An empty result gives an empty array, not null. Null here means the query
                // failed.
                return strs;
            }
			catch (Exception exp) { SetErrorMsg("RunSqlStrs", SQL, exp.Message); return null; }
			finally { if (isUseTrans == false) cm.Connection.Close(); }
        }
		
	    

		/// <summary>
		/// 运行SQL语句,返回第一个值
		/// </summary>
		public string RunSqlGetID(string SQL)
		{
			// Returns the first column of the first row as a string. A database NULL becomes an
			// empty string, and both "no row" and a failed query give null. The count-first
			// readers, InsertDataStr and FindLastOrderID all go through this method.
			SetCommand(SQL, 1);
			try
			{
				if (cm.Connection.State == System.Data.ConnectionState.Broken || cm.Connection.State == System.Data.ConnectionState.Closed)
					cm.Connection.Open();

				using SqlDataReader Temp = cm.ExecuteReader(CommandBehavior.SingleRow);
				if (Temp.Read() == true)
					return Temp.GetValue(0).ToString();
				else
					return null;
			}
			catch (Exception exp) { SetErrorMsg("RunSqlGetID", SQL, exp.Message); return null; }
			finally { if (isUseTrans == false) cm.Connection.Close(); }
		}



		/// <summary>
		/// 运行SQL语句，包括（select,insert,update,delete等）
		/// </summary>
		public void RunSql(string SQL)
		{
			// Runs SQL text of any kind and records the affected-row count in ExecuteRowCount. For
			// a batch that changes no rows, such as a plain select, ExecuteNonQuery reports -1.
			SetCommand(SQL, 1);
			try
			{
				if (cm.Connection.State == System.Data.ConnectionState.Broken || cm.Connection.State == System.Data.ConnectionState.Closed)
					cm.Connection.Open();
				executeRowCount =cm.ExecuteNonQuery();
			}
			catch (Exception exp) { SetErrorMsg("RunSql", SQL, exp.Message); }
			finally { if (isUseTrans == false) cm.Connection.Close(); }
		}

		/// <summary>
		/// 运行SQL语句,判断是否有记录，有是返回true，没有记录返回false
		/// </summary>
		public bool RunSqlExists(string SQL)
		{
			// With CloseConnection, closing the reader also closes the connection. The result
			// comes from HasRows alone, without calling Read.
			SetCommand(SQL, 1);
			try
			{
				if (cm.Connection.State == System.Data.ConnectionState.Broken || cm.Connection.State == System.Data.ConnectionState.Closed)
					cm.Connection.Open();
				SqlDataReader Temp = cm.ExecuteReader(CommandBehavior.CloseConnection);
				if (Temp.HasRows) return true; else return false;
			}
			catch (Exception exp) { SetErrorMsg("RunSqlDataSet", SQL, exp.Message); return true; }
			finally { if (isUseTrans == false) cm.Connection.Close(); }
		}

		/// <summary>
		/// 根据传入的表名，字段名与值进行数据插入操作,要求ziduan与msg的数量一样，且msg为经过的Functions.SqlChar()处理的值
		/// 并返回标识列，失败则返回-1
		/// </summary>
		/// <param name="TableName"></param>
		/// <param name="ziduan">字段名里不能有空格，逗号，分号，如有，请加中括号使用</param>
		/// <param name="msg">值</param>
		/// <returns>返回加入新记录的ID，设置了返回自动编号属性的才能返回正确ID</returns>
		public string InsertDataStr(string TableName, string[] ziduan, string[] msg)
		{
			
			
		   // Builds "insert into T ([a],[b])  values ('x','y')  select scope_identity() as a1",
		   // skipping every column whose value is "_n_". For example, ziduan {Name, Age} with msg
		   // {Tom, _n_} becomes "insert into T ([Name])  values ('Tom')  select scope_identity()
		   // as a1". Every value is wrapped in single quotes and msg is indexed in step with
		   // ziduan, so it must be at least as long.
		   StringBuilder insertstr=new StringBuilder(300);
		   insertstr.Append("insert into ");
			insertstr.Append(TableName);
			insertstr.Append(" ([");
			for(int i=0;i<ziduan.Length;i++)
			{
				if(msg[i]!="_n_")
				{
					insertstr.Append(ziduan[i]);
					insertstr.Append("],[");
				}
			}
		
			// The loop leaves a trailing ",[" after the last column name. Removing 2 characters
			// turns "...[Name],[" into "...[Name]".
			insertstr=insertstr.Remove(insertstr.Length-2,2);
		
			insertstr.Append(")  values ('");
			for(int i=0;i<ziduan.Length;i++)
			{
				if(msg[i]!="_n_")
				{
					insertstr.Append(msg[i]);
					insertstr.Append("','");
				}
			}
		
		// The value loop leaves a trailing ",'" after the last value. Removing 2 characters turns
		// "'Tom','" into "'Tom'", which then closes the values list.
		insertstr=insertstr.Remove(insertstr.Length-2,2);
		insertstr.Append(")  select scope_identity() as a1");
		// The new identity is read through RunSqlGetID. A null there, from a failure or no row, is
		// reported as "-1".
		string retid=RunSqlGetID(insertstr.ToString());
			if(retid==null)
				return "-1";
			else
				return retid;
		}

		/// <summary>
		/// 根据传入的表名，字段名与msg用到的值进行数据修改操作,要求ziduan与msg的数量一样，且msg为经过的Functions.SqlChar()处理的值
		/// </summary>
		/// <param name="TableName"></param>
		/// <param name="ziduan">字段名里不能有空格，逗号，分号</param>
		/// <param name="msg"></param>
		/// <param name="tiaojian">更新条件</param>
		/// <returns></returns>
		public bool UpdateData(string TableName, string[] ziduan, string[] msg,string tiaojian)
		{
		
			// Builds "update T set [a]='x',[b]='y' where <tiaojian>", skipping columns whose value
			// is "_n_". The condition text is appended as given.
			StringBuilder updatestr = new StringBuilder(300);
			updatestr.Append("update ");
			updatestr.Append(TableName);
			updatestr.Append(" set ");
			for (int i = 0; i < ziduan.Length; i++)
			{
				if (msg[i] != "_n_")
				{
					updatestr.Append("[");
					updatestr.Append(ziduan[i]);
					updatestr.Append("]='");
					updatestr.Append(msg[i]);
					updatestr.Append("',");
				}
			}
			
			// Drops the comma left after the last assignment.
			updatestr=updatestr.Remove(updatestr.Length-1,1);
			
			updatestr.Append(" where ");
			updatestr.Append(tiaojian);
			RunSql(updatestr.ToString());
			// True means the statement did not fail, even if it matched no rows. ExecuteRowCount
			// gives the number actually updated.
			return errorMsg == "0";
		}

        /// <summary>
        /// 更新OrderID,将大于OrderID>=orderValue 的+1,相同的为一组
        /// </summary>
        /// <param name="tableName"></param>
        /// <param name="columnName"></param>
        /// <param name="columnValue"></param>
        /// <param name="orderValue"></param>
        public void UpdateOrder(string tableName, string columnName, string columnValue, string orderValue)
        {
            // Moves up by 1 every orderID at or above orderValue within the group where columnName
            // equals columnValue, but only if some row already holds orderValue. For example,
            // orders 1, 2, 3 with orderValue 2 become 1, 3, 4, freeing slot 2. With orderValue 5
            // and no such row, nothing changes.
            string SQL;
            SQL = "select top 1 orderID from " + tableName + " where  orderID =@orderValue";
            SQL += " and " + columnName + "=@columnValue";
            SQL = "if Exists(" + SQL + ") ";
            SQL += "update " + tableName + " set orderID = orderID + 1 where orderID >=@orderValue and " + columnName + "=@columnValue";
            // The values are added as parameters on the shared command and removed in finally.
            // This keeps them from being sent with later calls even when RunSql's logging throws.
            // Any parameters already on the command are sent too.
            SqlParameter orderParam = cm.Parameters.AddWithValue("@orderValue", orderValue);
            SqlParameter columnParam = cm.Parameters.AddWithValue("@columnValue", columnValue);
            try
            {
                RunSql(SQL);
            }
            finally
            {
                cm.Parameters.Remove(orderParam);
                cm.Parameters.Remove(columnParam);
            }
        }

        /// <summary>
        /// 更新orderID,从orderValue开始+1
        /// </summary>
        /// <param name="tableName"></param>
        /// <param name="orderValue"></param>
        public void UpdateOrder(string tableName, string orderValue)
        {
            // Same shift as the grouped overload, but over the whole table: when a row holds
            // orderValue, every orderID at or above it goes up by 1.
            string SQL;
            SQL = "select top 1 orderID from " + tableName + " where  orderID=@orderValue";
            SQL = "if Exists(" + SQL + ") ";
            SQL += "update " + tableName + " set orderID = orderID + 1 where orderID >=@orderValue";
            // Removed again in finally, like the grouped overload's parameters.
            SqlParameter orderParam = cm.Parameters.AddWithValue("@orderValue", orderValue);
            try
            {
                RunSql(SQL);
            }
            finally
            {
                cm.Parameters.Remove(orderParam);
            }
        }

        /// <summary>
        /// 查询OrderID的最大值,加1，再返回
        /// </summary>
        /// <param name="tableName"></param>
        /// <param name="columnName"></param>
        /// <param name="columnValue"></param>
        /// <returns></returns>
        public int FindLastOrderID(string tableName, string columnName, string columnValue)
        {
            // Returns the highest orderID in the group plus 1. For example, a highest value of 7
            // gives 8.
            string vodText = "select top 1 orderID from " + tableName + " where " + columnName + "=@columnValue order by orderID desc";
            SqlParameter columnParam = cm.Parameters.AddWithValue("@columnValue", columnValue);
            try
            {
                vodText = RunSqlGetID(vodText);
            }
            finally
            {
                // The parameter is removed before the result is parsed, so it never lingers on the
                // shared command.
                cm.Parameters.Remove(columnParam);
            }
            int retInt;
            // A null result, from no row or a failed query, an empty string from a NULL orderID,
            // or the literal text "null" all give 1.
            if (string.IsNullOrEmpty(vodText) || vodText == "null")
                retInt = 1;
            else
                retInt = int.Parse(vodText) + 1;
            return retInt;
        }

        /// <summary>
        /// 查询OrderID的最大值,加1，再返回
        /// </summary>
        /// <param name="tableName"></param>
        /// <returns></returns>
        public int FindLastOrderID(string tableName)
        {
            // Table-wide version: returns the highest orderID plus 1, or 1 when there is no row,
            // the value is NULL or the query fails.
            string vodText = "select top 1 orderID from " + tableName + " order by orderID desc";
            vodText = RunSqlGetID(vodText);
            int retInt;
            if (string.IsNullOrEmpty(vodText) || vodText == "null")
                retInt = 1;
            else
                retInt = int.Parse(vodText) + 1;
            return retInt;
        }
		#endregion
	}
}
