/*
 * Keeps a point-of-sale database in step with a remote web service. Downloaded rows are renamed
 * through per-table XML mappings and merged into local tables. Local rows picked by SQL in pos.ini
 * are renamed, posted, and then flagged or moved to history tables. Transfers are started by the
 * step timer, which timerExc marks due once a second, by the grid buttons, and by a named pipe on
 * which syncAll runs UploadAll and then DownLoadAll and answers True or False. downLoad and upLoad
 * test and set isDownRun and isUpRun under runLock, so a request that arrives while one runs is
 * turned away. Progress goes to OPR_LOG, the 日志 tab and the topmost badge.
 */
using NLog;
using System;
using System.Collections;
using System.Collections.Generic;
using System.Data;
using System.Data.SqlClient;
using System.Linq;
using System.Runtime.InteropServices;
using System.Threading;
using System.Windows.Forms;
using System.Xml.Serialization;
using Newtonsoft.Json;
using System.Text;
using System.Dynamic;
using System.IO.Pipes;
using System.IO;
using System.Net;

namespace PosSync
{
    public partial class MainForm : Form
    {
        /// <summary>
        /// Sequential layout keeps these eight 16-bit fields in this order, which is the layout the
        /// Win32 SYSTEMTIME structure passed to SetLocalTime expects.
        /// </summary>
        [StructLayout(LayoutKind.Sequential)]
        private struct Systemtime
        {
            public short year;
            public short month;
            public short dayOfWeek;
            public short day;
            public short hour;
            public short minute;
            public short second;
            public short milliseconds;
        }


        /// <summary>
        /// Sets the machine's local clock from a SYSTEMTIME. It returns false when Windows refuses,
        /// for example when the process may not change the time.
        /// </summary>
        [DllImport("kernel32.dll")]
        private static extern bool SetLocalTime(ref Systemtime time);


        #region 参数
        /// <summary>
        /// Holds the last non-minimized window state, so that RestoreWindow can bring the form back
        /// to it.
        /// </summary>
        FormWindowState fwsPrevious;
        /// <summary>
        /// A topmost badge window, created in MainForm_Load. Every transfer method writes short
        /// status text to it through changeLabel, so it must exist before any download or upload
        /// runs.
        /// </summary>
        private frmTopMost myTopMost;

        Logger logger = LogManager.GetCurrentClassLogger();

        /// <summary>
        /// Built in the constructor from the config file name read from pos.ini. Every
        /// ServiceConfig lookup in MainForm_Load goes through it.
        /// </summary>
        XMLBase xmlBase = null;

        /// <summary>
        /// Filled in MainForm_Load from the WebUrl value of the ServiceConfig/DownLoad node.
        /// </summary>
        string m_saleForceUrl = "";
        string m_mesUrl = "";
        string m_easUrl = "";
        string m_srmUrl = "";

        //调用方法List
        List<TimerModel> stepList = new List<TimerModel>();
        /// <summary>
        /// Entries whose TimerInfo is a clock time "HH:mm:ss". timerExc_Tick marks them due, and
        /// stepList holds entries whose TimerInfo is an interval in seconds.
        /// </summary>
        List<TimerModel> dateList = new List<TimerModel>();

        /// <summary>
        /// Bound to the two grids and run in list order by the buttons, DownLoadAll and UploadAll.
        /// The grids' IsExcuted check boxes write back into these same objects.
        /// </summary>
        List<TimerModel> downList = new List<TimerModel>();
        List<TimerModel> upLoadList = new List<TimerModel>();
        //上一次服务动作时间
        DateTime lastTime = DateTime.Now;
        //最大静止时间 (单位：秒) 该时间内无操作自动重启服务
        double maxSs = 3600 * 100;

        /// <summary>
        /// Replaces every '?' in a download entry's TableName, and filters DOWNLOAD_LOG and
        /// PRODUCT_STORE by store.
        /// </summary>
        string storeId = "";
        /// <summary>
        /// Name of the XML service configuration. upLoad also compares it with "Config.xml" to
        /// decide whether synced rows may be moved to history.
        /// </summary>
        string config = "";
        /// <summary>
        /// Replaces every '!' in a download entry's TableName.
        /// </summary>
        string scaleId = "";
        /// <summary>
        /// Set while a download or an upload runs. The timers on the UI thread and the syncAll
        /// thread both check and set these flags, under runLock.
        /// </summary>
        bool isDownRun = false;
        bool isUpRun = false;
        /// <summary>
        /// Only the test-and-set of the two flags runs under this lock. Each run clears its own
        /// flag by a plain assignment on every exit path.
        /// </summary>
        readonly object runLock = new object();

        #endregion


        #region 初始化
        /// <summary>
        /// Reads marketid, config and scaleId from the [System] section of pos.ini.
        /// Path.GetDirectoryName(BaseDirectory + "../") keeps the trailing "..", so the file read
        /// is pos.ini in the parent of the application folder.
        /// </summary>
        public MainForm()
        {
            InitializeComponent();
            storeId = OperateIniFile.ReadIniData("System", "marketid", "", Path.GetDirectoryName(AppDomain.CurrentDomain.BaseDirectory + "../") + "\\pos.ini");
            config = OperateIniFile.ReadIniData("System", "config", "", Path.GetDirectoryName(AppDomain.CurrentDomain.BaseDirectory + "../") + "\\pos.ini");
            scaleId = OperateIniFile.ReadIniData("System", "scaleId", "", Path.GetDirectoryName(AppDomain.CurrentDomain.BaseDirectory + "../") + "\\pos.ini");
            // Must follow the config read, since XMLBase is opened on that file name. An empty
            // config value reaches XMLBase as it is.
            xmlBase = new XMLBase(config);
        }

        /// <summary>
        /// Runs in order: prune old logs, read URLs and timer intervals, start the timers, build
        /// the four entry lists, bind the grids, start the pipe thread. Any exception in that block
        /// shows one message and skips the remaining steps; the badge is still created and the form
        /// still minimized afterwards.
        /// </summary>
        private void MainForm_Load(object sender, EventArgs e)
        {
            try
            {
                //清除日志
                deleteLogText();

                //URL
                m_saleForceUrl = xmlBase.GetNodeValue(xmlBase.GetNodeObject("ServiceConfig/DownLoad"), "WebUrl");

                //时间的timer
                timerDate.Interval = Convert.ToInt32(xmlBase.GetNodeValue(xmlBase.GetNodeObject("ServiceConfig"), "TimerDate"));
                // The config values replace the designer's 60000 and 6000 ms intervals.
                // Convert.ToInt32 throws on a missing or non-numeric value, which lands in the
                // catch before any timer or list is set up.
                timerDate.Start();
                timerStep.Interval = Convert.ToInt32(xmlBase.GetNodeValue(xmlBase.GetNodeObject("ServiceConfig"), "TimerStep"));
                timerStep.Start();

                //轮询的timer，该timer没有间隔
                timerExc.Start();

                //列表初始化
                stepList = GetTimerInfo(xmlBase.GetServiceConfig("ServiceConfig", "1", ""));
                // downList and upLoadList are built separately from the DownLoad and Upload nodes.
                // They are only run on demand; the step timer runs stepList.
                dateList = GetTimerInfo(xmlBase.GetServiceConfig("ServiceConfig", "2", ""));
                downList = GetTimerInfo(xmlBase.GetServiceConfig("ServiceConfig", "1", "DownLoad"));
                upLoadList = GetTimerInfo(xmlBase.GetServiceConfig("ServiceConfig", "1", "Upload"));

                // Stamping every step entry with the load time makes its first run wait one full
                // interval. For example, TimerInfo "300" first fires about five minutes after
                // start-up.
                DateTime now = DateTime.Now;
                for (int i = 0; i < stepList.Count; i++)
                {
                    stepList[i].PreExcTime = now;
                }

                //表格页面显示刷新
                dgvDown.DataSource = downList;
                // btnOK_Click reads these lists back by casting DataSource to List<TimerModel>, so
                // DataSource must stay a list of that type.
                dgvUpload.DataSource = upLoadList;

                // The pipe listener runs on its own foreground thread. Each pass starts its
                // successor, and MainForm_FormClosed ends the process with Environment.Exit.
                new Thread(syncAll).Start();
            }
            catch
            {
                MessageBox.Show("画面初始化异常！");
            }
            // Saved before minimizing, so that RestoreWindow returns to the state the form opened
            // in.
            fwsPrevious = this.WindowState;

            myTopMost = new frmTopMost(this);
            myTopMost.TopMost = true;
            myTopMost.Show();

            // The form starts minimized; the badge created above stays visible on top of other
            // windows.
            this.WindowState = FormWindowState.Minimized;
        }

        /// <summary>
        /// Restores the form only when it is minimized, and hides the tray icon while the form is
        /// shown.
        /// </summary>
        private void notifyIcon1_MouseClick(object sender, MouseEventArgs e)
        {
            if (WindowState == FormWindowState.Minimized)
            {
                this.Visible = true;
                this.WindowState = FormWindowState.Normal;
                notifyIcon1.Visible = false;
            }
        }

        /// <summary>
        /// Uploads and then downloads the entries ticked in the two grids. A false result stops
        /// only the loop that produced it, so downloads still run after an upload failed. Each
        /// downLoad also uploads the upload entries with its ClassName.
        /// </summary>
        private void btnOK_Click(object sender, EventArgs e)
        {
            List<TimerModel> upList = (List<TimerModel>)dgvUpload.DataSource;
            foreach (TimerModel tm in upList)
            {
                if (tm.IsExcuted)
                {
                    if (!upLoad(tm))
                        break;
                }
            }

            // This local shadows the downList field but refers to the same list, because
            // MainForm_Load bound the grid to that field.
            List<TimerModel> downList = (List<TimerModel>)dgvDown.DataSource;
            foreach (TimerModel tm in downList)
            {
                if (tm.IsExcuted)
                {
                    if (!downLoad(tm))
                        break;
                }
            }
        }
        /// <summary>
        /// Returns the time from which the service should send changes for tm.ClassName. The result
        /// is the stored START_TIME minus 29 minutes, so consecutive windows overlap; a stored
        /// 10:30:00 yields 10:01:00 of the same day.
        /// </summary>
        private string getSyncTime(TimerModel tm)
        {
            string findSql = "select START_TIME from SYNC_SCHEDULE where ENTITY_NAME = @ENTITY_NAME";

            DataBase db = new DataBase();
            object o = db.ExecuteScalar(findSql, new SqlParameter[] { new SqlParameter("@ENTITY_NAME", tm.ClassName ?? "") });

            // A missing row and a DBNull both end here, because DBNull.ToString() is empty. The
            // early fixed time then asks for everything.
            if (o == null || string.IsNullOrEmpty(o.ToString()))
            {
                return "1900-01-01 10:00:00";
            }
            else
            {
                // The cast needs START_TIME to come back as a DateTime; any other type throws to
                // the caller's catch.
                DateTime dt = (DateTime)o;
                dt = dt.AddMinutes(-29);//每次同步前半小时的数据
                return dt.ToString("yyyy-MM-dd HH:mm:ss");
            }
        }

        /// <summary>
        /// Records the server's sync time for an entity and may reset the local clock. The clock is
        /// set to the server time only when the two calendar days differ, so an error of a few
        /// hours on the same day is left alone.
        /// </summary>
        private void saveSyncTime(string entityName, string syncTime)
        {
            DateTime serverTime;
            // A null or unparsable syncTime skips the clock check but is still stored. A null
            // concatenates as empty text, so START_TIME gets ''.
            bool flag = DateTime.TryParse(syncTime, out serverTime);
            if (!string.IsNullOrEmpty(syncTime) && flag)
            {
                string clientTime = DateTime.Now.ToString("yyyy-MM-dd");
                string compareTime = serverTime.ToString("yyyy-MM-dd");
                if (!clientTime.Equals(compareTime))
                {
                    SetSystemTime(serverTime);
                }
            }

            // Both statements embed values through SqlText, which doubles quotes. The INSERT
            // relies on SYNC_SCHEDULE having exactly these three columns in this order.
            string insertSql = "INSERT into SYNC_SCHEDULE VALUES ('" + SqlText(entityName) + "','" + SqlText(syncTime) + "',GETDATE())";
            string updateSql = "update SYNC_SCHEDULE set START_TIME = '" + SqlText(syncTime) + "',LAST_UPDATED_STAMP = GETDATE() where ENTITY_NAME = '" + SqlText(entityName) + "'";

            string findSql = "select START_TIME from SYNC_SCHEDULE where ENTITY_NAME = '" + SqlText(entityName) + "'";

            DataBase db = new DataBase();
            object o = db.ExecuteScalar(findSql);

            // Upsert by lookup: a row is inserted the first time an entity is seen, and updated
            // after that.
            if (o == null || string.IsNullOrEmpty(o.ToString()))
            {
                db.update(insertSql);
            }
            else
            {
                db.update(updateSql);
            }

        }

        /// <summary>
        /// Downloads one entry and applies it. Returns false when an exception is thrown or
        /// another download is running, which stops the callers' loops; a skipped entry returns
        /// true.
        /// </summary>
        private bool downLoad(TimerModel tm)
        {
            try
            {
                // Logged before the busy check, so a refused attempt still leaves this line in the
                // log.
                addLogText("正在下载" + tm.ClassName + "数据.......");
                // A request that arrives while another download runs is not done and is reported
                // as a failure, so that the till is not told that it succeeded.
                lock (runLock)
                {
                    if (isDownRun)
                    {
                        addLogText("正在处理下载数据，等待下次处理.......");
                        return false;
                    }
                    isDownRun = true;
                }
                // Before pulling new data, local changes of the same ClassName are pushed first.
                // Their result is not checked, so a failed or busy upload does not stop the
                // download.
                foreach (TimerModel up in upLoadList)
                {
                    if (up.ClassName.Equals(tm.ClassName))
                    {
                        upLoad(up);
                    }
                }
                //生成参数
                Hashtable hashJson = new Hashtable();

                // Writes the substituted name back into the shared entry; later runs see the
                // already substituted text.
                tm.TableName = tm.TableName.Replace("?", storeId);
                tm.TableName = tm.TableName.Replace("!", scaleId);
                DataBase db = new DataBase();
                // When this store has no DOWNLOAD_LOG row, ProductPromo and ProductPromoCPDetail
                // are skipped after the fetch and count as success. Finishing ProductPromoCPDetail
                // deletes that row again, so promotions are applied only while such a row exists.
                string chk_logSql = "SELECT * FROM DOWNLOAD_LOG WHERE PRODUCT_STORE_ID = '" + SqlText(storeId) + "'";
                List<Dictionary<string, object>> chk_log = db.getDictionaryList(chk_logSql);
                hashJson.Add("tableName", tm.TableName);
                hashJson.Add("syncTime", getSyncTime(tm));

                Hashtable tableParam = new Hashtable();
                string jsonString = JsonConvert.SerializeObject(hashJson);

                tableParam.Add("inJsonParam", jsonString);

                // The first message's Value must be SyncResult JSON carrying data and syncTime. An
                // empty reply list or bad JSON throws into the catch, which returns false.
                List<PosMsg> msg = WebSvcCaller.QuerySoapWebServiceList(tableParam, tm.Url, tm.FunctionName);
                SyncResult sr = JsonConvert.DeserializeObject<SyncResult>(msg[0].Value);
                DataSet ds = sr.data;

                // Renames service columns to local column names. The DataSet that reaches
                // updateData is this copy, not ds.
                DataSet dsTemp = changeDtColName(ds);
                if (chk_log.Count < 1)
                {
                    if (tm.ClassName == "ProductPromo" || tm.ClassName == "ProductPromoCPDetail")
                    {
                        isDownRun = false;
                        return true;
                    }
                }
                if (updateData(dsTemp, tm))
                {
                    saveSyncTime(tm.ClassName, sr.syncTime);
                    // Counts the rows received in ds, not the rows changed. The badge is updated
                    // only when something arrived; the log line is written even for zero.
                    int i = 0;
                    foreach (DataTable dt1 in ds.Tables)
                    {
                        foreach (DataRow dr in dt1.Rows)
                        {
                            i++;
                        }
                    }
                    addLogText(tm.ClassName + "完成下载，共下载" + i + "数据");
                    if (i > 0)
                        myTopMost.changeLabel(tm.ClassName + "完成下载，共下载" + i + "数据");
                    // updateData either returns true or throws, so a failed apply reaches the
                    // catch below with its message.
                    if (tm.ClassName == "ProductPromoCPDetail")//下载促销数据完成时  删除表头
                    {
                        deleteDownloadLog();
                    }
                }
                else
                {
                    addLogText(tm.ClassName + "下载失败");
                    myTopMost.changeLabel(tm.ClassName + "下载失败");
                }
            }
            catch (Exception e)
            {
                addLogText(tm.ClassName + "下载失败:" + e.Message);
                myTopMost.changeLabel(tm.ClassName + "下载失败:网络异常，请稍后再试");
                isDownRun = false;
                return false;
            }
            isDownRun = false;
            return true;
        }

        /// <summary>
        /// Clears this store's DOWNLOAD_LOG rows in one transaction. Any error is swallowed, so a
        /// failed delete leaves the rows and the next promotion download runs again.
        /// </summary>
        private void deleteDownloadLog()
        {
            try
            {
                DataBase db = new DataBase();
                // Disposing the connection closes it, and rolls back a transaction left open.
                using (SqlConnection conn = db.GetSqlConnection())
                {
                    SqlTransaction myTrans = conn.BeginTransaction();
                    string deleteSql = "DELETE FROM  DOWNLOAD_LOG WHERE PRODUCT_STORE_ID = @PRODUCT_STORE_ID";
                    db.updateData(deleteSql, new SqlParameter[] { new SqlParameter("@PRODUCT_STORE_ID", storeId ?? "") }, conn, myTrans);
                    // 提交事务
                    myTrans.Commit();
                }
            }
            catch (Exception)
            {
                
            }
        }

        /// <summary>
        /// Merges every table of ds into its mapped local table inside one transaction. "All"
        /// empties the table and bulk-inserts. "DELETEINSERT" deletes the incoming keys in batches,
        /// then bulk-inserts. Otherwise rows are matched by key one at a time: matches are updated
        /// or deleted and dropped from the table, and the remaining rows are passed to
        /// updateDataByDs. Any exception rolls back everything and is rethrown.
        /// </summary>
        private bool updateData(DataSet ds, TimerModel tm)
        {
            DataBase db = new DataBase();
            SqlConnection conn = db.GetSqlConnection();
            using (SqlTransaction myTrans = conn.BeginTransaction())
            {
                try
                {
                    foreach (DataTable dt in ds.Tables)
                    { 
                        // Empty tables keep their source name and mapping; only tables with rows
                        // are renamed to their destination.
                        if (dt == null || dt.Rows.Count < 1)
                            continue;

                        // The mapping file is found by the name changeDtColName gave the table,
                        // which is the mapping's own SourceTable.
                        XMLBase xbase = new XMLBase(dt.TableName + ".xml");
                        string xmlString = xbase.ToString();
                        DataMapping dm = (DataMapping)XMLBase.Deserialize(typeof(DataMapping), xmlString);
                        dt.TableName = dm.DestinationTable;
                        List<CopyMapping> mappingPk = CopyMapping.GetPk(dm.cmList);

                        // Example with key columns A and B and mapped columns A, B and C on table
                        // T. chkStr becomes " where 1=1  and A=@A and B=@B", and updateSql becomes
                        // "update T set A=@A,B=@B,C=@C" followed by that where clause.
                        string deleteSql = "delete from " + dt.TableName;
                        string chkSql = "select count(1) from " + dt.TableName;
                        string chkStr = " where 1=1 ";

                        string updateSql = "update " + dt.TableName + " set ";
                        string delSql = "delete from " + dt.TableName;
                        foreach (CopyMapping cm in mappingPk)
                        {
                            chkStr = chkStr + " and " + cm.DestinationColumn + "=@" + cm.DestinationColumn;
                        }

                        foreach (CopyMapping cm in dm.cmList)
                        {
                            updateSql = updateSql + cm.DestinationColumn + "=@" + cm.DestinationColumn + ",";

                        }

                        // Drops the comma after the last assignment. This needs at least one
                        // mapped column.
                        updateSql = updateSql.Remove(updateSql.Length - 1);

                        chkSql = chkSql + chkStr;
                        updateSql = updateSql + chkStr;
                        delSql = delSql + chkStr;
                        SqlParameter[] param = new SqlParameter[dm.cmList.Count];
                        SqlParameter[] chkparam = new SqlParameter[mappingPk.Count];
                        // DownType must match "All" or "DELETEINSERT" exactly, with that case; any
                        // other value, null included, takes the row-by-row branch.
                        if (!string.IsNullOrEmpty(tm.DownType) && tm.DownType.Equals("All"))
                        {
                            // When T has an IS_SYNC column, rows with is_sync = 0 are kept, and so
                            // are rows where it is NULL, since NULL <> 0 is not true. Every other
                            // row is deleted before the bulk insert.
                            string chkColSql = "select count(1) from syscolumns where id=object_id('" + dt.TableName + "') and name='IS_SYNC'";
                            object chkColResult = db.ExecuteScalar(chkColSql, null, conn, myTrans);
                            if (int.Parse(chkColResult.ToString()) > 0)
                            {
                                deleteSql += " where is_sync <> 0";
                            }
                            db.ExecuteScalar(deleteSql, null, conn, myTrans);
                        }
                        else if (!string.IsNullOrEmpty(tm.DownType) && tm.DownType.Equals("DELETEINSERT"))
                        {
                            // Builds "delete from T where (A=@DEL0 AND B=@DEL1) OR (A=@DEL2 AND
                            // B=@DEL3) ...". Parameter numbers restart at 0 for each batch. Rows
                            // stay in dt, so all of them are re-inserted by updateDataByDs
                            // afterwards.
                            string sql = "delete from " + dt.TableName + " where ";
                            string del = "";
                            List<SqlParameter> delParams = new List<SqlParameter>();
                            int count = 0;
                            // Every column changeDtColName builds is a string column, so key
                            // values are sent as text; a DBNull becomes "".
                            for (int i = dt.Rows.Count - 1; i >= 0; i--)//循环取删除条件字符串
                            {
                                count++;
                                del += "(";
                                foreach (CopyMapping cm in mappingPk)
                                {
                                    string delParamName = "@DEL" + delParams.Count;
                                    del = del + cm.DestinationColumn + "=" + delParamName + " AND ";
                                    delParams.Add(new SqlParameter(delParamName, dt.Rows[i][cm.DestinationColumn]?.ToString() ?? ""));
                                }
                                // Removes the trailing "AND " and leaves a space before ")". With
                                // no key columns this Remove gets a negative index and throws,
                                // which rolls the whole merge back.
                                del = del.Remove(del.Length - 4);//去掉最后的" AND "
                                del += ") OR ";
                                // At most 100 rows go into one statement, so a statement carries
                                // 100 times the key count of parameters; for two keys that is 200.
                                if (count >= 100)
                                {
                                    del = del.Remove(del.Length - 3);//去掉最后的" OR "
                                    string sqlTemp = sql + del;
                                    db.ExecuteScalar(sqlTemp, delParams.ToArray(), conn, myTrans);
                                    count = 0;
                                    del = "";
                                    delParams.Clear();
                                }
                            }
                            // Flushes the last partial batch. For example, 250 rows give batches
                            // of 100, 100 and 50.
                            if (count > 0)//处理最后一个不满整百的删除条件
                            {
                                del = del.Remove(del.Length - 3);//去掉最后的" OR "
                                string sqlTemp = sql + del;
                                db.ExecuteScalar(sqlTemp, delParams.ToArray(), conn, myTrans);
                                count = 0;
                                del = "";
                                delParams.Clear();
                            }
                        }
                        else
                        {
                            // Walks backwards so that RemoveAt(i) shifts only rows already
                            // visited.
                            for (int i = dt.Rows.Count - 1; i >= 0; i--)
                            {
                                int j = 0;
                                foreach (CopyMapping cm in dm.cmList)
                                {
                                    param[j] = new SqlParameter();
                                    param[j].ParameterName = cm.DestinationColumn;
                                    param[j].Value = dt.Rows[i][cm.DestinationColumn];
                                    j++;
                                }
                                j = 0;
                                foreach (CopyMapping cm in mappingPk)
                                {
                                    chkparam[j] = new SqlParameter();
                                    chkparam[j].ParameterName = cm.DestinationColumn;
                                    chkparam[j].Value = dt.Rows[i][cm.DestinationColumn];
                                    j++;
                                }


                                // Counts existing rows with this key. chkparam holds only the key
                                // columns, in the same order as chkStr names them.
                                object chk = db.ExecuteScalar(chkSql, chkparam, conn, myTrans);
                                if (int.Parse(chk.ToString()) > 0)
                                {
                                    // RowError "isDeleteSync" is the marker changeDtColName sets
                                    // for rows the service flagged for deletion. A flagged row is
                                    // deleted; an unflagged match is updated. Either way it is
                                    // removed, so updateDataByDs does not insert it again.
                                    if (dt.Rows[i].RowError.Equals("isDeleteSync"))
                                        db.updateData(delSql, param, conn, myTrans);
                                    else
                                        db.updateData(updateSql, param, conn, myTrans);
                                    dt.Rows.RemoveAt(i);
                                }
                                else
                                {
                                    // A flagged row with no local match is dropped. Unflagged new
                                    // rows stay and are inserted by updateDataByDs.
                                    if (dt.Rows[i].RowError.Equals("isDeleteSync"))
                                        dt.Rows.RemoveAt(i);
                                }
                            }
                        }
                    }
                    // Runs in the same transaction, so a failed insert also undoes the deletes and
                    // updates above.
                    db.updateDataByDs(ds, conn, myTrans);
                    myTrans.Commit();
                }
                catch (Exception ex)  //如果事物执行失败则回滚
                {
                    myTrans.Rollback();
                    db.Close();
                    throw ex;
                }
                finally
                {
                    db.Close();
                }
            }
            return true;
        }

        /// <summary>
        /// Copies each service table into a new string-typed table. The new table is named by the
        /// mapping's SourceTable; its columns are named by DestinationColumn and captioned with
        /// SourceColumn, so values are read by caption and written by name. Mapping files are found
        /// by the service table name plus ".xml".
        /// </summary>
        private DataSet changeDtColName(DataSet ds)
        {
            DataSet dsResult = new DataSet();
            DataBase db = new DataBase();
            foreach (DataTable dt in ds.Tables)
            {
                XMLBase xbase = new XMLBase(dt.TableName + ".xml");
                string xmlString = xbase.ToString();
                DataMapping dm = (DataMapping)XMLBase.Deserialize(typeof(DataMapping), xmlString);


                DataTable dtTemp = new DataTable();
                dtTemp.TableName = dm.SourceTable;
                foreach (CopyMapping cm in dm.cmList)
                {
                    DataColumn dc = new DataColumn(cm.DestinationColumn);
                    dc.Caption = cm.SourceColumn;
                    dtTemp.Columns.Add(dc);
                }
                // When the local table has an IS_SYNC column the mapping does not name, an IS_SYNC
                // column captioned "isSync" is added.
                if (dtTemp.Columns["IS_SYNC"] == null)
                {
                    string chkColSql = "select count(1) from syscolumns where id=object_id('" + dm.DestinationTable + "') and name='IS_SYNC'";
                    object chkColResult = db.ExecuteScalar(chkColSql);
                    if (int.Parse(chkColResult.ToString()) > 0)
                    {
                        DataColumn dc = new DataColumn("IS_SYNC");
                        dc.Caption = "isSync";
                        dtTemp.Columns.Add(dc);//是否上传
                    }
                }



                // Each incoming table needs an isDeleteSync column. Reading a missing column
                // throws, and the whole download then fails.
                foreach (DataRow dr in dt.Rows)
                {
                    DataRow tempRow = dtTemp.NewRow();
                    // A "1" marks the row with RowError "isDeleteSync", which updateData reads to
                    // delete instead of upsert.
                    if (dr["isDeleteSync"] != null && dr["isDeleteSync"].ToString().Equals("1"))
                    {
                        tempRow.RowError = "isDeleteSync";
                    }
                    foreach (DataColumn dc in dtTemp.Columns)
                    {
                        // Mapped columns the service did not send stay DBNull. This check runs
                        // before the isSync case, so IS_SYNC is set to "1" only when the service
                        // table also has an isSync column.
                        if (!dt.Columns.Contains(dc.Caption))//检查列名是否包含该列
                        {
                            continue;
                        }
                        if (dc.Caption.Equals("isSync"))//设置需要同步的记录的isSync标记
                        {
                            tempRow[dc.ColumnName] = "1";
                        }
                        else
                        {
                            tempRow[dc.ColumnName] = dr[dc.Caption];
                        }

                        // "imgsyncposnull" is the text changeDtColNameByUp writes for empty values
                        // on upload; here it is turned back into an empty cell.
                        if (tempRow[dc.ColumnName] != null && tempRow[dc.ColumnName].ToString().Equals("imgsyncposnull"))
                        {
                            tempRow[dc.ColumnName] = null;
                        }
                    }

                    dtTemp.Rows.Add(tempRow);
                }
                dsResult.Tables.Add(dtTemp);
            }
            return dsResult;
        }

        /// <summary>
        /// Puts '_' before each upper-case letter after the first and upper-cases the result. For
        /// "ProductStoreId" the capitals are at 7 and 12; each insert shifts later positions by
        /// one, so the underscores land at 7 and 13, giving "PRODUCT_STORE_ID".
        /// </summary>
        private string changeName(string colName)
        {
            List<int> index = new List<int>();
            for (int i = 1; i < colName.Length; i++)
            {

                if (char.IsUpper(colName, i))
                {
                    index.Add(i);
                }
            }

            string newColName = colName;
            int tempIndex = 0;
            foreach (int i in index)
            {
                newColName = newColName.Insert(i + tempIndex, "_");
                tempIndex++;
            }

            return newColName.ToUpper();
        }

        private void btnCancel_Click(object sender, EventArgs e)
        {
            this.Close();
        }

        private string ExecuteServiceCommon(string url, string nodePath, Object[] args)
        {
            string str = "";
            try
            {
                string className = xmlBase.GetNodeValue(xmlBase.GetNodeObject(nodePath), "ClassName");
                string functionName = xmlBase.GetNodeValue(xmlBase.GetNodeObject(nodePath), "FunctionName");
            }
            catch
            {

            }

            return str;
        }

        /// <summary>
        /// A due date entry only refreshes lastTime and clears its flag; no transfer starts from
        /// here. A flag set by timerExc stays set until the next tick of this timer, up to one
        /// TimerDate interval later.
        /// </summary>
        private void timerDate_Tick(object sender, EventArgs e)
        {
            try
            {
                for (int i = 0; i < dateList.Count; i++)
                {
                    if (dateList[i].IsExcuted)
                    {
                        lastTime = DateTime.Now;
                        dateList[i].IsExcuted = false;
                    }
                }
            }
            catch
            {
            }
        }

        /// <summary>
        /// Runs each due step entry on the UI thread, so the form does not respond while a transfer
        /// runs.
        /// </summary>
        private void timerStep_Tick(object sender, EventArgs e)
        {
            try
            {
                for (int i = 0; i < stepList.Count; i++)
                {
                    if (stepList[i].IsExcuted)
                    {
                        lastTime = DateTime.Now;
                        // TmType must be exactly "DownLoad" to download; any other value uploads.
                        // A null TmType throws, ends this tick and leaves the flag set, so the
                        // entry is retried on the next tick.
                        if (stepList[i].TmType.Equals("DownLoad"))
                            downLoad(stepList[i]);
                        else
                            upLoad(stepList[i]);

                        // The flag is cleared even when the transfer returned false, for example
                        // because another run was busy. That entry then waits for its next
                        // interval.
                        stepList[i].IsExcuted = false;
                    }
                }
            }
            catch
            {
            }

        }

        /// <summary>
        /// timerExc keeps its designer interval of 1000 ms, so this runs about once a second. It
        /// restarts the application after long inactivity and marks timer entries due. One bad
        /// TimerInfo throws and skips every later entry for this tick.
        /// </summary>
        private void timerExc_Tick(object sender, EventArgs e)
        {
            try
            {
                // maxSs is 3600 × 100 = 360000 seconds, so the restart happens after 100 hours
                // without a step or date run.
                if (DateTime.Now > lastTime.AddSeconds(maxSs))
                {
                    Application.Restart();
                }
                DateTime now = DateTime.Now;
                for (int i = 0; i < stepList.Count; i++)
                {
                    // Example: TimerInfo "300" with PreExcTime 10:00:00 is due on the first tick
                    // at or after 10:05:00. PreExcTime then becomes that tick's time, so any
                    // lateness carries into the next interval.
                    DateTime dt = stepList[i].PreExcTime.AddSeconds(Convert.ToDouble(stepList[i].TimerInfo));
                    if (dt <= now)
                    {
                        stepList[i].IsExcuted = true;
                        stepList[i].PreExcTime = now;
                    }
                }
                for (int i = 0; i < dateList.Count; i++)
                {
                    // TimerInfo must be "HH:mm:ss", such as "02:30:00". It matches only on a tick
                    // whose clock reads that exact second, so a tick that skips that second misses
                    // the run.
                    string[] timeList = dateList[i].TimerInfo.Split(new char[] { ':' });
                    if (now.Hour == Convert.ToInt32(timeList[0])
                        && now.Minute == Convert.ToInt32(timeList[1])
                        && now.Second == Convert.ToInt32(timeList[2]))
                    {
                        dateList[i].IsExcuted = true;
                    }
                }
            }
            catch
            {
            }
        }

        /// <summary>
        /// Flattens the configuration into one entry per TimerInfo string of every event of every
        /// service, each with its service's Url. For example, a service with two events, the first
        /// listing "300" and "600", gives three entries. The catch only rethrows, so a failure
        /// surfaces in MainForm_Load.
        /// </summary>
        private List<TimerModel> GetTimerInfo(List<ServiceModel> serviceList)
        {
            List<TimerModel> tmList = new List<TimerModel>();
            try
            {
                foreach (ServiceModel sm in serviceList)
                {
                    foreach (EventModel em in sm.EventList)
                    {
                        foreach (string ti in em.TimerInfo)
                        {
                            TimerModel tm = new TimerModel();
                            tm.TmType = em.TmType;
                            tm.Url = sm.Url;
                            tm.ClassName = em.ClassName;
                            tm.TableName = em.TableName;
                            tm.FunctionName = em.FunctionName;
                            tm.DownType = em.DownType;
                            tm.TimerInfo = ti;
                            tm.SyncHisDay = em.SyncHisDay;
                            tm.IsExcuted = false;
                            tmList.Add(tm);
                        }
                    }
                }
                
            }
            catch
            {
                throw;
            }
            
            return tmList;
        }

        /// <summary>
        /// Uploads rows selected by SQL kept in pos.ini and, on success, marks them synced.
        /// TableName lists entries separated by ';', each with at least four ':'-separated fields.
        /// Field 0 is the [UpSql] key in pos.ini and also the name of the UpLoad mapping file;
        /// field 3 says whether the rows are flagged afterwards ("true"). When IsStoreOpen
        /// returns false nothing is uploaded and true is returned.
        /// </summary>
        private bool upLoad(TimerModel tm)
        {
            // When the store is closed and past its closing time, nothing is sent and the method
            // falls through to the final return true.
            if (IsStoreOpen())
            {
                try
                {
                    addLogText("正在上传" + tm.ClassName + "数据.......");
                    lock (runLock)
                    {
                        if (isUpRun)
                        {
                            addLogText("正在处理上传数据，等待下次处理.......");
                            return false;
                        }
                        isUpRun = true;
                    }
                    // Example: "A:x:y:true;B:x:y:false" reads the SQL for A and B from pos.ini.
                    // Only A's rows are flagged and archived after a successful upload. Fields 1
                    // and 2 are not read here.
                    string[] sqlList = tm.TableName.Split(new char[] { ';' });
                    DataBase db = new DataBase();

                    DataSet ds = new DataSet();
                    int dtCount;
                    foreach (string sqlString in sqlList)
                    {
                        string[] strList = sqlString.Split(new char[] { ':' });
                        // break, not continue: the first entry with fewer than four fields also
                        // ends every entry after it, including the empty entry after a trailing
                        // ';'.
                        if (strList.Length < 4)
                            break;
                        // This pos.ini lies in the application folder itself, not in the parent
                        // folder the constructor reads.
                        string sql = OperateIniFile.ReadIniData("UpSql", strList[0], "", AppDomain.CurrentDomain.BaseDirectory + "pos.ini");
                        DataTable dtTemp = db.GetDataTable(sql);
                        if (dtTemp != null && dtTemp.Rows.Count > 0)
                        {
                            dtTemp.TableName = strList[0];
                            // DisplayExpression only carries field 3 on to updateSyncFlag and
                            // moveSyncedRowsToHis.
                            dtTemp.DisplayExpression = strList[3];
                            ds.Tables.Add(dtTemp);
                        }
                    }
                    // Tables with no rows were never added, so zero here means there is nothing to
                    // send; that counts as success.
                    dtCount = ds.Tables.Count;

                    if (dtCount <= 0)
                    {
                        addLogText(tm.ClassName + "完成上传，共上传0数据");
                        isUpRun = false;
                        return true;
                    }

                    // A null result, after a mapping error, makes the next line throw, and the
                    // catch reports the upload as failed.
                    DataSet dsTemp = changeDtColNameByUp(ds);
                    dtCount = dsTemp.Tables.Count;


                    Hashtable table = new Hashtable();

                    table.Add("data", dsTemp);

                    Hashtable tableParam = new Hashtable();
                    // A serialization error is only logged; the call below then goes out without
                    // inJsonParam.
                    try
                    {
                    string jsonString = JsonConvert.SerializeObject(table);
                    tableParam.Add("inJsonParam", jsonString);
                    }
                    catch (Exception ex) 
                    {
                        addLogText("错误" +ex.Message );
                    }
                    List<PosMsg> posmsg = WebSvcCaller.QuerySoapWebServiceList(tableParam, tm.Url, tm.FunctionName);

                    UploadResult ur = JsonConvert.DeserializeObject<UploadResult>(posmsg[0].Value);

                    // Only the exact text "success" counts. A null result throws into the catch,
                    // and any other text is logged, shown and written to UPLOAD_RESULT.
                    if (ur.result.Equals("success"))
                    {
                        updateSyncFlag(ds);

                        // Uses ds, not dsTemp, because flags and history use the local table and
                        // column names. Rows move to history only under a config other than
                        // "Config.xml" and with DownType "HIS".
                        if(config != "Config.xml")
                        {
                            if (!string.IsNullOrEmpty(tm.DownType) && tm.DownType.Equals("HIS"))
                            {
                                moveSyncedRowsToHis(ds, tm);
                            }
                        }

                        // Counts the local rows that were sent, over all tables.
                        int i = 0;
                        foreach (DataTable dt1 in ds.Tables)
                        {
                            foreach (DataRow dr in dt1.Rows)
                            {
                                i++;
                            }
                        }
                        addLogText(tm.ClassName + "完成上传，共上传" + i + "数据");
                        if (dtCount > 0)
                            myTopMost.changeLabel(tm.ClassName + "完成上传，共上传" + i + "数据");
                    }
                    else
                    {
                        addLogText(tm.ClassName + "上传失败");
                        myTopMost.changeLabel(tm.ClassName + "上传失败");
                        // Records the service's error in UPLOAD_RESULT; the method still returns
                        // true, so callers' loops go on.
                        saveErrorLog(ur);
                    }

                }
                catch (Exception e)
                {
                    addLogText(tm.ClassName + "上传失败:" + e.Message);
                    myTopMost.changeLabel(tm.ClassName + "上传失败:网络异常，请稍后再试");
                    isUpRun = false;
                    return false;
                }
            }
            isUpRun = false;
            return true;
        }

        /// <summary>
        /// Returns false only when PRODUCT_STORE has a row for this store with status 'CLOSE' whose
        /// STORE_CLOSETIME has passed. The loop copies dt[0] on each pass, so the first row
        /// decides. Example: a close time of 22:00 gives false at 22:05 and true at 21:55.
        /// </summary>
        private bool IsStoreOpen()
        {
            StringBuilder sb = new StringBuilder();

            sb.Append(" SELECT *  FROM PRODUCT_STORE WHERE  STORE_STATUS_ID='CLOSE'");
            sb.Append(" AND PRODUCT_STORE_ID =@PRODUCT_STORE_ID");

            SqlParameter[] spList = new SqlParameter[] { new SqlParameter("@PRODUCT_STORE_ID", storeId) };

            DataBase db = new DataBase();

            List<ProductStore> dt = db.GetDataSql<ProductStore>(sb.ToString(), spList);
            if (dt != null && dt.Count > 0)
            {
                ProductStore storeInfo = new ProductStore();
                for (int i = 0; i < dt.Count; i++)
                {
                    storeInfo.STORE_CLOSETIME = dt[0].STORE_CLOSETIME;
                }
                // No rows, or a close time still ahead, counts as open.
                if (storeInfo.STORE_CLOSETIME < DateTime.Now)
                {
                    return false;
                }
                else
                {
                    return true;
                }
            }
            else
                return true;
        }

        /// <summary>
        /// Sets is_sync = '1' on each uploaded source row, matched by the mapping's key columns,
        /// all in one transaction. Only tables whose fourth field was "true" are touched. The
        /// mapping comes from UpLoad\&lt;table&gt;.xml, the same file changeDtColNameByUp used.
        /// </summary>
        private void updateSyncFlag(DataSet ds)
        {
            DataBase db = new DataBase();
            SqlConnection conn = db.GetSqlConnection();
            using (SqlTransaction myTrans = conn.BeginTransaction())
            {
                try
                {
                    foreach (DataTable dt in ds.Tables)
                    {
                        // DisplayExpression holds the fourth field set in upLoad; anything but
                        // "true", with that case, skips the table.
                        if (!dt.DisplayExpression.Equals("true"))
                            continue;

                        XMLBase xbase = new XMLBase("UpLoad\\" + dt.TableName + ".xml");
                        string xmlString = xbase.ToString();
                        DataMapping dm = (DataMapping)XMLBase.Deserialize(typeof(DataMapping), xmlString);

                        List<CopyMapping> mappingPk = CopyMapping.GetPk(dm.cmList);

                        string chkStr = " where 1=1 ";

                        // Example with source key ID on table S: "update S set is_sync = '1' where
                        // 1=1  and ID=@ID". Values come from the rows that were read, not the
                        // renamed copy.
                        string updateSql = "update " + dm.SourceTable + " set is_sync = '1'";

                        foreach (CopyMapping cm in mappingPk)
                        {
                            chkStr = chkStr + " and " + cm.SourceColumn + "=@" + cm.SourceColumn;
                        }

                        updateSql = updateSql + chkStr;

                        SqlParameter[] chkparam = new SqlParameter[mappingPk.Count];

                        foreach (DataRow dr in dt.Rows)
                        {

                            int j = 0;
                            foreach (CopyMapping cm in mappingPk)
                            {
                                chkparam[j] = new SqlParameter();
                                chkparam[j].ParameterName = cm.SourceColumn;
                                chkparam[j].Value = dr[cm.SourceColumn];
                                j++;
                            }

                            db.updateData(updateSql, chkparam, conn, myTrans);
                        }

                    }
                    myTrans.Commit();
                }
                catch (Exception ex)  //如果事物执行失败则回滚
                {
                    myTrans.Rollback();
                    db.Close();
                    throw ex;
                }
                finally
                {
                    db.Close();
                }
            }
        }

        /// <summary>
        /// For each flagged table, copies synced rows to &lt;SourceTable&gt;_HIS and deletes them
        /// from the source. It can limit this to rows older than SyncHisDay days, and prunes
        /// history rows older than ten days. All statements share one transaction.
        /// </summary>
        private void moveSyncedRowsToHis(DataSet ds, TimerModel tm)
        {
            DataBase db = new DataBase();
            SqlConnection conn = db.GetSqlConnection();
            using (SqlTransaction myTrans = conn.BeginTransaction())
            {
                try
                {
                    foreach (DataTable dt in ds.Tables)
                    {
                        if (!dt.DisplayExpression.Equals("true"))
                            continue;

                        XMLBase xbase = new XMLBase("UpLoad\\" + dt.TableName + ".xml");
                        string xmlString = xbase.ToString();
                        DataMapping dm = (DataMapping)XMLBase.Deserialize(typeof(DataMapping), xmlString);

                       

                        // The cutoff uses the database server's date, not the local clock. Only
                        // the date is kept, so the cutoff falls at midnight.
                        object dtdate = db.ExecuteScalar("SELECT GETDATE()", null, conn, myTrans);
                        string currentDate = null;
                        if(dtdate!=null)
                        {
                            currentDate = Convert.ToDateTime(dtdate).ToString("yyyy-MM-dd");
                        }

                        string sqlWhere = null;

                        int syncHisDays = 0;
                        try
                        {
                            // Example: SyncHisDay "3" adds " AND CREATED_STAMP<
                            // dateadd(day,-3,'<today>') ", moving only rows created before
                            // midnight three days ago. An empty, non-numeric or non-positive value
                            // moves every synced row.
                            if (!string.IsNullOrEmpty(tm.SyncHisDay) && int.TryParse(tm.SyncHisDay, out syncHisDays) && syncHisDays > 0 && !string.IsNullOrEmpty(currentDate))
                            {
                                sqlWhere = " AND CREATED_STAMP< dateadd(day," + (syncHisDays * -1) + ",'" + currentDate + "') ";
                            }
                        }
                        catch (Exception)
                        {
                        }


                        // Joins every key column between source and history. With keys A and B on
                        // S this gives "S.A = S_HIS.A AND  S.B = S_HIS.B".
                        string wherePK = null;
                        if(dm.cmList!=null)
                        {
                            IEnumerable<CopyMapping> mappingList = dm.cmList.Where(p => p.IsPk);
                            if (mappingList != null)
                            {
                                //多个主建
                                foreach (CopyMapping mapping in mappingList)
                                {
                                    if(string.IsNullOrEmpty(wherePK))
                                    {
                                        wherePK = dm.SourceTable + "." + mapping.SourceColumn + " = " + dm.SourceTable + "_HIS." + mapping.SourceColumn;
                                    }
                                    else
                                    {
                                        wherePK = wherePK + " AND  " + dm.SourceTable + "." + mapping.SourceColumn + " = " + dm.SourceTable + "_HIS." + mapping.SourceColumn;
                                    }
                                }
                            }
                        }

                        // History rows whose whole key, every key column together, appears among the
                        // rows about to be archived are deleted first, so the INSERT does not
                        // duplicate them.
                        if (!string.IsNullOrEmpty(wherePK))
                        {
                            string deleteHISSql = " delete from  " + dm.SourceTable + "_HIS where EXISTS (SELECT 1 from  " + dm.SourceTable + " where IS_SYNC = '1' " + sqlWhere + " AND " + wherePK + ") ";
                            db.updateData(deleteHISSql, null, conn, myTrans);
                        }

                        // SELECT * needs S_HIS to have the same columns as S, in the same order.
                        string insertSql = " INSERT into  " + dm.SourceTable + "_HIS SELECT * from  " + dm.SourceTable + " where IS_SYNC = '1' " + sqlWhere + " ";
                        string deleteSql = " delete from  " + dm.SourceTable + " where IS_SYNC <> '0' " + sqlWhere + " ";
                        db.updateData(insertSql, null, conn, myTrans);
                        db.updateData(deleteSql, null, conn, myTrans);
                        // History rows more than ten days old by CREATED_STAMP are deleted on
                        // every run.
                        string deleteHis = " delete from  " + dm.SourceTable + "_HIS where DATEDIFF(DAY,CREATED_STAMP,GETDATE())> 10";
                        db.updateData(deleteHis, null, conn, myTrans);

                       

                    }
                    myTrans.Commit();
                }
                catch (Exception ex)  //如果事物执行失败则回滚
                {
                    myTrans.Rollback();
                    db.Close();
                    throw ex;
                }
                finally
                {
                    db.Close();
                }
            }
        }

        /// <summary>
        /// Stores the service's result, table name and error text in UPLOAD_RESULT, relying on its
        /// column order. Failures are swallowed.
        /// </summary>
        private void saveErrorLog(UploadResult ur)
        {
            DataBase db = new DataBase();
            try
            {

                string insertSql = "insert into UPLOAD_RESULT values ('" + SqlText(ur.result) + "','" + SqlText(ur.tableName) + "','" + SqlText(ur.errMsg) + "')";
                db.update(insertSql);
            }
            catch (Exception)
            {

            }
            finally
            {
                db.Close();
            }
        }

        /// <summary>
        /// Builds the upload copy of each table. It is named by the mapping's DestinationTable, its
        /// columns by DestinationColumn, with values read by the caption SourceColumn. Any error is
        /// logged and yields null, which upLoad reports as a failed upload.
        /// </summary>
        private DataSet changeDtColNameByUp(DataSet ds)
        {
            try
            {
                DataSet dsResult = new DataSet();
                foreach (DataTable dt in ds.Tables)
                {

                    XMLBase xbase = new XMLBase("UpLoad\\" + dt.TableName + ".xml");
                    string xmlString = xbase.ToString();
                    DataMapping dm = (DataMapping)XMLBase.Deserialize(typeof(DataMapping), xmlString);


                    DataTable dtTemp = new DataTable();
                    dtTemp.TableName = dm.DestinationTable;
                    foreach (CopyMapping cm in dm.cmList)
                    {
                        DataColumn dc = new DataColumn(cm.DestinationColumn);
                        dc.Caption = cm.SourceColumn;
                        dtTemp.Columns.Add(dc);
                    }

                    foreach (DataRow dr in dt.Rows)
                    {
                        DataRow tempRow = dtTemp.NewRow();
                        foreach (DataColumn dc in dtTemp.Columns)
                        {
                            // A mapped source column missing from the query result leaves oldCol
                            // null; the next line throws and the method returns null.
                            DataColumn oldCol = dt.Columns[dc.Caption];
                            Type tempType = oldCol.DataType;

                            tempRow[dc.ColumnName] = dr[dc.Caption];

                            // DBNull.ToString() is empty, so nulls and empty strings are both sent
                            // as the marker "imgsyncposnull", which changeDtColName turns back
                            // into an empty cell.
                            if (tempRow[dc.ColumnName] == null || string.IsNullOrEmpty(tempRow[dc.ColumnName].ToString()))
                            {
                                tempRow[dc.ColumnName] = "imgsyncposnull";
                            }
                            else if (tempType.Equals(typeof(DateTime)))
                            {
                                // Dates are sent as text with milliseconds; for example, 13:05:09
                                // and 250 ms ends in " 13:05:09.250".
                                tempRow[dc.ColumnName] = ((DateTime)(dr[dc.Caption])).ToString("yyyy-MM-dd HH:mm:ss.fff");
                            }
                            // IS_SYNC is always sent as "1", whatever the local value.
                            if (dc.ColumnName.ToUpper().Equals("IS_SYNC"))//设置需要同步的记录的isSync标记
                            {
                                tempRow[dc.ColumnName] = "1";
                            }
                        }

                        dtTemp.Rows.Add(tempRow);
                    }
                    dsResult.Tables.Add(dtTemp);
                }
                return dsResult;
            }
            catch (Exception ex)
            {
                logger.Error("changeDtColNameByUp" + ex.Message);
                return null;
            }
        }

        /// <summary>
        /// Returns the form to the state saved in fwsPrevious and shows it in the taskbar again.
        /// </summary>
        public void RestoreWindow()
        {
            this.WindowState = fwsPrevious;
            this.ShowInTaskbar = true;
        }

        /// <summary>
        /// Minimizing brings up the badge and drops the taskbar button. Any other state change is
        /// saved in fwsPrevious for RestoreWindow.
        /// </summary>
        private void frmMain_SizeChanged(object sender, EventArgs e)
        {
            if (this.WindowState == FormWindowState.Minimized)
            {
                this.myTopMost.Show();
                this.ShowInTaskbar = false;

            }
            else if (this.WindowState != fwsPrevious)
            {
                fwsPrevious = this.WindowState;
            }
        }

        /// <summary>
        /// Runs every download entry in order and stops at the first false.
        /// </summary>
        private void btnDown_Click(object sender, EventArgs e)
        {
            foreach (TimerModel tm in downList)
            {
                Console.WriteLine(tm.ClassName);
                if (!downLoad(tm))
                    break;
            }
        }

        private void btnUpload_Click(object sender, EventArgs e)
        {
            foreach (TimerModel tm in upLoadList)
            {
                if (!upLoad(tm))
                    break;
            }
        }

        //下载订货数据
        public bool DownLoadAll()
        {
            // Runs every download entry in order and stops at the first false. Only when all
            // succeed is this store's DOWNLOAD_LOG cleared, inside a transaction. Exceptions from
            // that delete go to the caller, syncAll, which shows them.
            bool flag = true;
            myTopMost.changeLabel("开始下载数据");
            foreach (TimerModel tm in downList)
            {
                if (!downLoad(tm))
                {
                    flag = false;
                    break;
                }
            }
            if (flag)
            {
                myTopMost.changeLabel("下载数据成功");
                DataBase db = new DataBase();
                using (SqlConnection conn = db.GetSqlConnection())
                {
                    SqlTransaction myTrans = conn.BeginTransaction();
                    string deleteSql = "DELETE FROM DOWNLOAD_LOG  where PRODUCT_STORE_ID= @PRODUCT_STORE_ID";
                    db.updateData(deleteSql, new SqlParameter[] { new SqlParameter("@PRODUCT_STORE_ID", storeId ?? "") }, conn, myTrans);
                    // 提交事务
                    myTrans.Commit();
                }
            }
            else
            {
                myTopMost.changeLabel("下载数据失败");
            }

            return flag;
        }

        //上传订单数据
        public bool UploadAll()
        {
            // Stops at the first failure, a busy upload included; uploads skipped after closing
            // time count as success.
            bool flag = true;

            myTopMost.changeLabel("开始上传数据");
            foreach (TimerModel tm in upLoadList)
            {
                if (!upLoad(tm))
                {
                    flag = false;
                    break;
                }
            }
            if (flag)
                myTopMost.changeLabel("上传数据成功");
            else
                myTopMost.changeLabel("上传数据失败");
            return flag;
        }

        public string test()
        {
            return "11111";
        }

        /// <summary>
        /// Once the log passes 10000 characters, the oldest 5000 are cut. Example: 10050 characters
        /// leave the last 5050. Setting Text raises this handler again, and it trims once more only
        /// if the text is still over the limit.
        /// </summary>
        private void rtbLog_TextChanged(object sender, EventArgs e)
        {
            if (rtbLog.Text.Length > 10000)
            {
                rtbLog.Text = rtbLog.Text.Substring(5000, rtbLog.Text.Length - 5000);
            }
        }

        /// <summary>
        /// Doubles single quotes so that a value can sit inside a '...' SQL literal; "a'b" becomes
        /// "a''b". null stays null and concatenates as empty text.
        /// </summary>
        private static string SqlText(string value)
        {
            return value == null ? null : value.Replace("'", "''");
        }

        /// <summary>
        /// Writes one line to the 日志 tab and to OPR_LOG with this computer's host name. Database
        /// errors are swallowed, so logging never fails a transfer.
        /// </summary>
        private void addLogText(string optDetail)
        {
            DataBase db = new DataBase();
            // Texts over 200 characters are cut to 199; a 250-character message keeps its first
            // 199. The cut text is used for both outputs.
            if (optDetail.Length > 200)
            {
                optDetail = optDetail.Substring(0, 199);
            }
            // The line also goes onto the 日志 tab, on the UI thread: the till's syncAll thread logs too.
            MethodInvoker showLine = delegate { rtbLog.AppendText(optDetail + Environment.NewLine); };
            if (InvokeRequired) BeginInvoke(showLine); else showLine();
            try
            {

                string insertSql = "insert into OPR_LOG(OPR_TYPE_ID,PARTY_ID,COMPUTER,OPR_DETAIL,CREATED_STAMP,UPDATED_STAMP) values ('SYNC','System','" + SqlText(Dns.GetHostName()) + "','" + SqlText(optDetail) + "',GETDATE(),GETDATE())";
                db.update(insertSql);
            }
            catch (Exception)
            {

            }
            finally
            {
                db.Close();
            }

        }
        /// <summary>
        /// Deletes OPR_LOG rows older than three days by the database clock. Errors are ignored.
        /// </summary>
        private void deleteLogText()
        {
            DataBase db = new DataBase();
            try
            {
                string deleteSql = "DELETE from opr_log where CREATED_stamp <= dateadd(day,-3,GETDATE())";
                db.update(deleteSql);
            }
            catch (Exception)
            {

            }
            finally
            {
                db.Close();
            }
        }

        /// <summary>
        /// Serves one till request per pass on the named pipe "syncAll". It waits for a client,
        /// pauses six seconds, uploads and then downloads, and writes "True" only when both
        /// succeed. Every pass, failed or not, ends by starting a new thread for the next client.
        /// </summary>
        public void syncAll()
        {
            try
            {
                // Allows up to 100 server instances with this name. The pipe only writes to the
                // client.
                using (NamedPipeServerStream pipeServer = new NamedPipeServerStream("syncAll", PipeDirection.Out, 100))
                {
                    pipeServer.WaitForConnection();
                    // The first TimerModel-based upload starts only six seconds after the client
                    // connects.
                    Thread.Sleep(6000);
                    using (StreamWriter sw = new StreamWriter(pipeServer))
                    {
                        // This is the syncAll thread: the badge is changed on its own UI thread.
                        myTopMost.BeginInvoke((MethodInvoker)delegate { myTopMost.TopMost = true; });
                        // Downloads run only after every upload succeeded. A closed store counts
                        // as success, so the answer can still be "True".
                        if (UploadAll())
                        {
                            if (DownLoadAll())
                            {
                                sw.AutoFlush = true;
                                sw.WriteLine("True");
                            }
                            else
                            {
                                sw.WriteLine("False");
                            }
                        }
                        else
                        {
                            sw.WriteLine("False");
                        }


                    }
                }
            }
            catch (Exception ex)
            {
                MessageBox.Show("syncAll" + ex.Message);
            }
            // Reached after an exception as well. A MessageBox above blocks this thread until it
            // is closed, so the next listener starts only after that.
            try
            {
                new Thread(syncAll).Start();
            }
            catch (Exception ex)
            {
                MessageBox.Show(ex.Message);
            }
        }

        /// <summary>
        /// Ends the whole process, including the syncAll thread waiting in WaitForConnection.
        /// </summary>
        private void MainForm_FormClosed(object sender, FormClosedEventArgs e)
        {
            Environment.Exit(0);
        }

        /// <summary>
        /// Copies each part of date into the SYSTEMTIME fields and hands them to SetLocalTime. The
        /// caller saveSyncTime does not check the result.
        /// </summary>
        private bool SetSystemTime(DateTime date)
        {

            Systemtime time;
            time.year = (short)date.Year;
            time.month = (short)date.Month;
            // DayOfWeek counts Sunday as 0, the same numbering SYSTEMTIME uses.
            time.dayOfWeek = (short)date.DayOfWeek;
            time.day = (short)date.Day;
            time.hour = (short)date.Hour;
            time.minute = (short)date.Minute;
            time.second = (short)date.Second;
            time.milliseconds = (short)date.Millisecond;
            return SetLocalTime(ref time);
        }

        #endregion
    }
}
