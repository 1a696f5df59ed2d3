/*
 * Handles the device and side tasks of the payment form: building a failure message from a payment
 * log, picking the next order number, sending one serial-port command, storing a customer rating
 * fetched over HTTP, and marking sale rows as done. Dispensing starts in insertBlank, which writes
 * rows with STATUS "0" and queues sendingSeasoning on the thread pool. sendingSeasoning reloads
 * the shared storeTastes list through getTemp and reads coils from a Modbus TCP device. It then
 * changes row statuses with updateTemp and pushes the first listed row with readDdata. The
 * ipAddress, port and busTcpClient fields are shared by these steps, getEvaluator runs behind a
 * semaphore, and deleteTakeOrder and capture clean up a paused order and request a camera
 * snapshot.
 */
using System;
using System.Collections.Generic;
using System.Data;
using System.Text;
using System.Windows.Forms;
using DevExpress.XtraGrid.Views.Grid;
using PosCommons.CommonMethod;
using PosCommons.Database;
using PosCommons.Database.BLL;
using PosCommons.Model;
using PosCommons.Model.OrderModel;
using PosCommons.Model.PayModel;
using PosCommons.Model.ProductModel;
using PosCommons.Model.Temp;
using PosCommons.Model.UserModel;
using PosCommons.Moudule;
using PosCommons.NetWork;
using PosCommons.UI;
using System.Linq;
using System.Net.Sockets;
using System.IO;
using System.IO.Ports;
using System.Net;
using Modbus.Device;
using PosCommons.Model.ProductStoreEvaluator;
using Newtonsoft.Json;
using System.Threading;
using NLog;
using Newtonsoft.Json.Linq;
using PosCommons.Database.Factory;
using HslCommunication.LogNet;
using HslCommunication.ModBus;
using HslCommunication;
using static PosCommons.UI.NewMessageDialog;

namespace payment
{
    public partial class Pay : PosCommons.Moudule.BaseForm
    {
        /// <summary>
        /// 获取弹框信息
        /// </summary>
        public void getLog()
        {
            // The path is built from the process's current directory, not from the executable's
            // folder. If the file is absent the method does nothing and failMessage keeps its old
            // value.
            string logFile = System.Environment.CurrentDirectory + "\\DLLS\\log.txt";
            if (File.Exists(logFile))
            {
                // Month and day are zero-padded to build an "MM-dd" tag, so 5 March gives "03-05".
                // Lines are kept by Contains, so a line holding this text anywhere passes, not
                // only in its date field.
                DateTime dt = DateTime.Now;
                string Month = dt.Month.ToString();
                if (Month.Length < 2)
                {
                    Month = "0" + Month;
                }
                string Day = dt.Day.ToString();
                if (Day.Length < 2)
                {
                    Day = "0" + Day;
                }
                string tempTxt = Month + "-" + Day;
                List<string> temporaryList2 = new List<string>();
                try
                {
                    // The file is read with the GB2312 code page, and every line is scanned before
                    // the time filter runs.
                    using (System.IO.StreamReader reader = new System.IO.StreamReader(logFile, Encoding.GetEncoding("GB2312")))//读取文件中的记录
                    {
                        string line;
                        while ((line = reader.ReadLine()) != null)
                        {
                            if (line.Contains(tempTxt))
                            {
                                temporaryList2.Add(line);
                            }
                        }
                    }
                    //判断当前时间的特定范围时间内有数据
                    for (int l = 0; l < temporaryList2.Count(); l++)
                    {
                        // The window is [now, now + 10 s], compared against the second '|' field
                        // of each line. At 14:30:00, a line whose field 1 is 14:30:07 is kept and
                        // one with 14:29:59 is dropped. A line with no '|' throws
                        // IndexOutOfRangeException, which the catch below turns into a dialog.
                        string dtime = dt.ToLongTimeString();//现在的时间
                        TimeSpan ts = TimeSpan.Parse(dtime);
                        ts = ts.Add(TimeSpan.FromSeconds(10));
                        string[] item = temporaryList2[l].Split('|');
                        if (TimeSpan.Parse(dtime) <= TimeSpan.Parse(item[1]))//过滤大于或等于当前时间的记录
                        {
                            if (TimeSpan.Parse(item[1]) <= ts)//过滤小于10秒的记录
                            {
                                // Matches are appended to the form-level temporaryList, which this
                                // method never clears, so entries from earlier calls stay in it
                                // and take part in the loop below.
                                temporaryList.Add(temporaryList2[l]);
                            }
                        }
                    }
                    //取固定范围数据下的数据
                    if (temporaryList != null && temporaryList.Count() > 0)
                    {
                        //判断有数据并拆分
                        for (int m = 0; m < temporaryList.Count(); m++)
                        {
                            //判断DataText是成功还是失败的文本
                            if (temporaryList[m].Contains(failLineTag))
                            {
                                // Each matching line overwrites failMessage, so the last match in
                                // list order is the one shown.
                                string[] item = temporaryList[m].Split('|');
                                // A line is split on '|' into field 0 (date) and field 1 (time).
                                // Those two fields, plus the text after the "STR_IN :" marker,
                                // make up the message.
                                string datetime = "";
                                string time = "";
                                string Retrieval = "";
                                string Fail = "";
                                datetime = item[0];
                                time = item[1];
                                Retrieval = item[2];
                                // Everything after the first "STR_IN :" becomes the reason. For
                                // "…|STR_IN : timeout", Fail is "timeout". With no marker the
                                // array has one element and Fail stays empty.
                                string[] tempFail = temporaryList[m].Split(new string[] { "STR_IN :" }, StringSplitOptions.None);
                                if (tempFail.Length > 1)
                                {
                                    Fail = tempFail[1].Trim();
                                }
                                // A later match overwrites an earlier one, so only one failure is
                                // reported.
                                failMessage = "支付失败时间：" + datetime + " " + time + "支付原因：" + Fail;
                            }
                        }
                    }
                    else
                    {
                        // This generic text is used whenever no log line falls inside the
                        // ten-second window, whether or not failure lines exist elsewhere in the
                        // file.
                        failMessage = "   移动支付失败   ";
                    }
                }
                catch (Exception ex)
                {
                    // Any parse or IO error ends the method here after logging, and failMessage is
                    // left as it was before the call.
                    logger.Error("Pay getLog exception:" + ex.Message + "获取导致当前异常的示例：" + ex.InnerException);
                    TipsDialog.show("提示信息", "失败原因：" + ex.Message);
                    TipsDialog.second = 3;
                    TipsDialog.dialog.timer1.Enabled = true;
                    return;
                }
            }
        }
        /// <summary>
        /// 获取单号最后一位
        /// </summary>
        /// <returns></returns>
        public string getNumber(string postingDate)
        {
            // The base is 10001 when the store has no order on this posting date yet.
            int orderNo = 10001;
            DataBase db = new DataBase();
            StringBuilder sb = new StringBuilder();
            // MAX over zero rows still returns one row with a NULL value, which is why the empty
            // check below falls back to 10001 instead of relying on the row count alone.
            sb.Append(@" SELECT  MAX(ATTR_NAME7) AS ATTR_NAME7  FROM  ORDER_HEADER oh  WHERE oh.PRODUCT_STORE_ID =@PRODUCT_STORE_ID"
                                   + " AND  POSTING_DATE =@POSTING_DATE");
            System.Data.SqlClient.SqlParameter[] parameters = new System.Data.SqlClient.SqlParameter[]
            {
                new System.Data.SqlClient.SqlParameter("@PRODUCT_STORE_ID", UserLoginModel.PRODUCT_STORE_ID ?? ""),
                new System.Data.SqlClient.SqlParameter("@POSTING_DATE", postingDate ?? "")
            };
            List<OrderHeaderModel> headerList = db.GetDataSql<OrderHeaderModel>(sb.ToString(), parameters);
            if (headerList != null && headerList.Count > 0)
            {
                if (!string.IsNullOrEmpty(headerList[0].ATTR_NAME7))
                {
                    // A non-numeric ATTR_NAME7 makes Convert.ToInt32 throw, and nothing in this
                    // method catches it, so the exception reaches the caller.
                    orderNo = Convert.ToInt32(headerList[0].ATTR_NAME7);
                }
                else
                {
                    orderNo = 10001;
                }
            }
            // Random.Next(1, 6) gives 1 to 5 because the upper bound is exclusive. A current
            // maximum of 10023 therefore becomes 10024 to 10028. A new Random is created on each
            // call.
            Random r = new Random();
            int rNumber = r.Next(1, 6);
            orderNo = orderNo + rNumber;
            return orderNo.ToString();
        }
        /// <summary>
        /// 白户打开和关闭串口
        /// </summary>
        /// <param name="obj"></param>
        public void getComBaiHu(object obj)
        {
            // obj is split on "-", with the first part as the number and the second as the port
            // name, so "3-COM4" gives comNumber "3" and portName "COM4". With only one part,
            // str[1] throws before the try block, so the exception leaves the method.
            string portSpec = (string)obj;
            string portName = "";
            string comNumber = "";
            string[] str = portSpec.Split(new string[] { "-" }, StringSplitOptions.RemoveEmptyEntries);
            foreach (string s in str)
            {
                comNumber = str[0];
                portName = str[1];
            }
            // The port runs at 9600 baud, 8 data bits, no parity and one stop bit.
            SerialPort serialPort = new SerialPort(portName, 9600);
            serialPort.Parity = Parity.None;
            serialPort.DataBits = 8;
            serialPort.StopBits = StopBits.One;
            try
            {
                serialPort.Open();
                // The MSG value is "08020" followed by comNumber, so "3" sends "080203". The JSON
                // text is written to the port as UTF-8 bytes.
                string temp = "08020" + comNumber;
                string jsonData = "{\"SUM\":\"0002\",\"CMD\":\"SEND\",\"MSG\":'" + temp + "'}";
                byte[] dataToSend = Encoding.UTF8.GetBytes(jsonData);
                serialPort.Write(dataToSend, 0, dataToSend.Length);
                logger.Debug("JSON数据已发送成功！" + jsonData);
                // BytesToRead is checked right after the write with no wait, so only reply bytes
                // already buffered are read and logged.
                if (serialPort.BytesToRead > 0)
                {
                    byte[] receivedData = new byte[serialPort.BytesToRead];
                    serialPort.Read(receivedData, 0, receivedData.Length);
                    string ss = Encoding.UTF8.GetString(receivedData);
                    logger.Debug("接收到JSON数据: " + ss);
                }
            }
            catch (Exception ex)
            {
                logger.Error("发送数据时发生错误：" + ex.Message);
            }
            finally
            {
                // The finally block runs whether or not Open succeeded, so the port is never left
                // open by this method.
                serialPort.Close();
            }
        }

        /// <summary>
        /// 获取评价信息
        /// </summary>
        /// <param name="obj"></param>
        public void getEvaluator(object obj)
        {
            // The semaphore serialises evaluator requests. The Release at the end sits after the
            // catch, so it also runs when the body throws.
            semaphore.Wait();
            string docId = (string)obj;
            try
            {
                // A POST with an empty body goes to the evaluator host on port 10791. A network
                // failure is recognised only by the marker text in the returned string.
                string APIRequestURL = "http://" + strEvaluatorIP + ":10791/inf/ES";
                string resultData = PosCommons.NetWork.RestClient.MMIPost(APIRequestURL, "");
                if (resultData.Contains("网络异常"))
                {
                    logger.Error("支付界面接收评价信息网络异常单号：" + docId + "，访问IP：" + APIRequestURL);
                }
                else if (!resultData.Contains("网络异常"))
                {
                    // The reply must carry "rst", "code" and "data" keys. A missing key yields
                    // null, and ToString then throws into the catch below, where it is only
                    // logged.
                    JObject JsonObject = (JObject)JsonConvert.DeserializeObject(resultData);
                    string rstTemp = JsonObject["rst"].ToString();
                    string codeData = JsonObject["code"].ToString();
                    logger.Info("支付界面接收评价信息返回结果：" + docId + "，" + resultData + "，访问IP：" + APIRequestURL);
                    // Both checks are substring tests, so any rst containing "OK" and any code
                    // text containing "0" pass.
                    if (rstTemp.Contains("OK") && codeData.Contains("0"))
                    {
                        List<ProductStoreEvaluator> storeEvaluators = new List<ProductStoreEvaluator>();
                        ProductStoreEvaluator storeEvaluator = new ProductStoreEvaluator();
                        storeEvaluator.DOC_ID = docId;
                        storeEvaluator.PRODUCT_STORE_ID = UserLoginModel.PRODUCT_STORE_ID;
                        storeEvaluator.PRODUCT_STORE_NAME = UserLoginModel.STORE_NAME;
                        // The data value 1 to 5 picks one of five satisfaction labels, from most
                        // to least satisfied. Any other value leaves EVALUATOR_NAME unset but the
                        // row is still inserted.
                        storeEvaluator.EVALUATOR_ID = JsonObject["data"].ToString();
                        if (storeEvaluator.EVALUATOR_ID == "1")
                        {
                            storeEvaluator.EVALUATOR_NAME = "非常满意";
                        }
                        if (storeEvaluator.EVALUATOR_ID == "2")
                        {
                            storeEvaluator.EVALUATOR_NAME = "满意";
                        }
                        if (storeEvaluator.EVALUATOR_ID == "3")
                        {
                            storeEvaluator.EVALUATOR_NAME = "基本满意";
                        }
                        if (storeEvaluator.EVALUATOR_ID == "4")
                        {
                            storeEvaluator.EVALUATOR_NAME = "不满意";
                        }
                        if (storeEvaluator.EVALUATOR_ID == "5")
                        {
                            storeEvaluator.EVALUATOR_NAME = "非常不满意";
                        }
                        // Formatting to a string and parsing back drops the sub-second part, so
                        // 12:00:00.734 is stored as 12:00:00.
                        storeEvaluator.CREATED_TIME = Convert.ToDateTime(DateTime.Now.ToString("yyyy-MM-dd HH:mm:ss"));
                        storeEvaluator.UPDATED_TIME = Convert.ToDateTime(DateTime.Now.ToString("yyyy-MM-dd HH:mm:ss"));
                        storeEvaluator.IS_SYNC = "0";
                        storeEvaluators.Add(storeEvaluator);
                        //插入到数据表
                        ReturnBaseModel returnEvaluator = DbBLL.InsertEvaluator(storeEvaluators);
                    }
                    else
                    {
                        logger.Error("支付界面等待顾客评价不满足：" + JsonObject);
                    }
                }
                else
                {
                    logger.Error("支付界面等待顾客评价超时！");
                }
            }
            catch (Exception ex)
            {
                logger.Error("支付界面 getEvaluator:" + ex.Message + "支付界面获取导致当前异常的示例：" + ex.InnerException);
            }
            semaphore.Release(); // 释放信号量
        }

        /// <summary>
        /// 更改完成后，修改商品状态为已完成，绑定到所对应的的订单上
        /// </summary>
        /// <param name="itemList"></param>
        /// <param name="orderId"></param>
        private void operationProduct(List<SaleItem> itemList, string orderId)
        {
            // Each item gets its own UPDATE on a new DataBase, with no transaction. If one fails,
            // the catch stops the loop and the earlier rows stay updated.
            try
            {
                for (int i = 0; i < itemList.Count; i++)
                {
                    StringBuilder sqlbuilder = new StringBuilder();
                    // The statement sets OPR_TYPE to 4 and stamps the time. It resets IS_SYNC to 0
                    // and stores the form's saleOrderId field as CAPTURE_ID, while the orderId
                    // argument goes into ORDER_ID.
                    sqlbuilder.Append(" update STORE_SALE_OPR_LOG set OPR_TYPE=4 , ");
                    sqlbuilder.Append(@"  OPR_TIME ='" + System.DateTime.Now.ToString("yyyy-MM-dd HH:mm:ss") + @"', IS_SYNC=0,CAPTURE_ID='" + quoteSqlValue(saleOrderId) + "',");
                    sqlbuilder.Append(" ORDER_ID ='" + quoteSqlValue(orderId) + @"' ");
                    sqlbuilder.Append(" where OPR_ID='" + quoteSqlValue(Convert.ToString(itemList[i].oprId)) + @"' ");
                    DataBase db = new DataBase();
                    db.update(sqlbuilder.ToString());
                }
            }
            catch (Exception ex)
            {
                logger.Error("Pay operationProduct:" + ex.Message + "获取导致当前异常的示例：" + ex.InnerException);
                TipsDialog.show("提示信息", "更改商品完成写入失败，请稍后再试！");
                TipsDialog.second = 3;
                TipsDialog.dialog.timer1.Enabled = true;
            }
        }

        /// <summary>
        /// 转义SQL字符串中的单引号
        /// </summary>
        private static string quoteSqlValue(string value)
        {
            // Single quotes are doubled so a value stays inside its SQL literal, so O'Neil becomes
            // O''Neil. A null stays null and concatenates as nothing, which leaves the literal as
            // ''.
            return value == null ? null : value.Replace("'", "''");
        }

        /// <summary>
        /// 下料到缓存表
        /// </summary>
        public void insertBlank(List<SaleItem> itemList, string orderId)
        {
            try
            {
                // getPostingData fills postingDate through the ref argument. On a null result or
                // flag "F", nothing is cached and no dispensing push is queued.
                DateTime postingDate = new DateTime();
                ReturnBaseModel pdResult = BLL.DbBLL.getPostingData(storeId, ref postingDate);
                if (pdResult == null || pdResult.flag == "F")
                {
                    NewMessageDialog.showDialog("提示信息", MessageDialogStyle.Oneselft, "获取门店过账日期失败！");
                    return;
                }
                List<ZyStoreTasteTempModel> tempList = new List<ZyStoreTasteTempModel>();
                for (int j = 0; j < itemList.Count; j++)
                {
                    ZyStoreTasteTempModel tasteTempModel = new ZyStoreTasteTempModel();
                    // Each field goes through ToString, so a null productName, attrName4 or
                    // formulaType throws NullReferenceException, which the outer catch reports.
                    tasteTempModel.PRODUCT_ID = itemList[j].productId.ToString();
                    tasteTempModel.PRODUCT_NAME = itemList[j].productName.ToString();
                    tasteTempModel.TASTE = itemList[j].attrName4.ToString();
                    // Status "0" is the queued state. getTemp reads it back and sendingSeasoning
                    // picks these rows up.
                    tasteTempModel.STATUS = "0";
                    tasteTempModel.FORMULA_TYPE = itemList[j].formulaType.ToString();
                    tasteTempModel.ORDER_ID = orderId;
                    tasteTempModel.POSTING_DATE = postingDate;
                    tempList.Add(tasteTempModel);
                }
                // All rows are inserted in one call. Only after it succeeds is sendingSeasoning
                // queued on the thread pool, so the device exchange runs off the calling thread.
                ReturnBaseModel temResult = DbBLL.insertBlanking(tempList);
                if (temResult == null || temResult.flag == "F")
                {
                    NewMessageDialog.showDialog("错误消息", NewMessageDialog.MessageDialogStyle.Oneselft, "下料数据缓存失败！");
                    return;
                }
                else
                {
                    ThreadPool.QueueUserWorkItem(new WaitCallback(sendingSeasoning), "");//下料推送异步
                }
            }
            catch (Exception ex)
            {
                // Any exception while building or inserting ends the method without queuing the
                // push.
                logger.Error("Pay insertBlank exception:" + ex.Message + "获取导致当前异常的示例：" + ex.InnerException);
                PosCommons.UI.TipsDialog.show("提示信息", "失败原因：下料数据缓存失败,请稍后再试！");
                PosCommons.UI.TipsDialog.second = 3;
                PosCommons.UI.TipsDialog.dialog.timer1.Enabled = true;
                return;
            }
        }

        /// <summary>
        /// 获取缓存表信息
        /// </summary>
        public void getTemp()
        {
            try
            {
                // The shared list is cleared first, so if the query throws it stays empty or
                // partly filled until the next successful call.
                storeTastes.Clear();
                // Only rows in status "0" or "1" are loaded, and there is no ORDER BY. Callers
                // treat storeTastes[0] as the next row, so which row is first depends on the order
                // the database returns.
                string sql = "SELECT  PRODUCT_ID,PRODUCT_NAME,TASTE,STATUS,FORMULA_TYPE,ORDER_ID ,CORNET  from ZY_STORE_TASTE_TEMP  WHERE STATUS IN ('0','1') ";
                List<Dictionary<string, object>> list = db.getDictionaryList(sql);
                if (list.Count() > 0)
                {
                    foreach (Dictionary<string, object> dict in list)
                    {
                        ZyStoreTasteTempModel ztm = new ZyStoreTasteTempModel();
                        // A null column becomes "" so later ToString calls on the model fields do
                        // not throw.
                        if (dict["PRODUCT_ID"] == null)
                        {
                            ztm.PRODUCT_ID = "";
                        }
                        else
                        {
                            ztm.PRODUCT_ID = dict["PRODUCT_ID"].ToString();
                        }
                        if (dict["PRODUCT_NAME"] == null)
                        {
                            ztm.PRODUCT_NAME = "";
                        }
                        else
                        {
                            ztm.PRODUCT_NAME = dict["PRODUCT_NAME"].ToString();
                        }
                        if (dict["TASTE"] == null)
                        {
                            ztm.TASTE = "";
                        }
                        else
                        {
                            ztm.TASTE = dict["TASTE"].ToString();
                        }
                        if (dict["STATUS"] == null)
                        {
                            ztm.STATUS = "";
                        }
                        else
                        {
                            // Status codes are replaced by display text: "0" becomes the queued
                            // label and "1" the in-progress label. Other values leave STATUS
                            // unset, though the WHERE clause admits only these two.
                            if (dict["STATUS"].ToString() == "0")
                            {
                                ztm.STATUS = "排队中";
                            }
                            else if (dict["STATUS"].ToString() == "1")
                            {
                                ztm.STATUS = "正在下料";
                            }
                        }
                        if (dict["ORDER_ID"] == null)
                        {
                            ztm.ORDER_ID = "";
                        }
                        else
                        {
                            ztm.ORDER_ID = dict["ORDER_ID"].ToString();
                        }
                        if (dict["FORMULA_TYPE"] == null)
                        {
                            ztm.FORMULA_TYPE = "";
                        }
                        else
                        {
                            ztm.FORMULA_TYPE = dict["FORMULA_TYPE"].ToString();
                        }
                        if (dict["CORNET"] == null)
                        {
                            ztm.CORNET = "";
                        }
                        else
                        {
                            // CORNET is used later both as the box number sent to the device and
                            // as the key for updateTemp.
                            ztm.CORNET = dict["CORNET"].ToString();
                        }
                        storeTastes.Add(ztm);
                    }
                }
            }
            catch (Exception ex)
            {
                logger.Error("Pay getTemp exception:" + ex.Message + "获取导致当前异常的示例：" + ex.InnerException);
            }
        }

        /// <summary>
        /// 核查下料机状态
        /// </summary>
        /// <param name="obj">1</param>
        private void sendingSeasoning(object obj)
        {
            try
            {
                // The list is reloaded from the table, so this method acts on database state, not
                // on the items passed to insertBlank. With no queued or in-progress rows it does
                // nothing.
                getTemp();
                if (storeTastes != null && storeTastes.Count > 0)
                {
                    try
                    {
                        // The port is probed with a short-lived connection before any Modbus
                        // traffic. The nested conversions yield the same integer as
                        // Convert.ToInt32(port).
                        bool isOpen = IsPortOpen(ipAddress.ToString(), int.Parse(Convert.ToInt32(port).ToString()));
                        logger.Debug("支付界面IP和端口及验证：" + ipAddress + "," + port + "," + isOpen.ToString());
                        if (isOpen)
                        {
                            using (TcpClient tcpclient = new TcpClient())
                            {
                                tcpclient.Connect(ipAddress, Convert.ToInt32(port));
                                // Any previous HslCommunication client is closed before a new one
                                // replaces it, so only one such connection is held in
                                // busTcpClient.
                                if (busTcpClient != null)
                                {
                                    busTcpClient.ConnectClose();
                                }
                                busTcpClient = new ModbusTcpNet(ipAddress, Convert.ToInt32(port), 1);
                                OperateResult connect = busTcpClient.ConnectServer();
                                bool bor1 = this.busTcpClient.ReadCoil("23").Content;//请求下料机电机状态
                                ushort tempResion = this.busTcpClient.ReadUInt16("11").Content;//电机运转停止原因
                                bool bor2 = this.busTcpClient.ReadCoil("24").Content;//下料完成信号
                                logger.Debug("支付界面请求下料机状态：" + bor1.ToString() + "," + tempResion.ToString() + "," + bor2.ToString());
                                // When both coils are off, rows whose CORNET equals the
                                // register-11 value are set to "2", then the next row is pushed
                                // and marked "1". readDdata writes the low word of the box number
                                // to register 11, so after pushing box 7 this reads 7 and marks
                                // that row. If box 8 is queued next, it is then pushed and set to
                                // "1".
                                if (bor1 == false && bor2 == false)//电机状态是灭, 下料成功信号是灭
                                {
                                    updateTemp(tempResion.ToString(), "2");//修改下料成功信号
                                    getTemp();
                                    if (storeTastes != null && storeTastes.Count() > 0)
                                    {
                                        readDdata();
                                        updateTemp(storeTastes[0].CORNET.ToString(), "1");
                                    }
                                    // The final reload drops rows set to "2" from storeTastes and
                                    // shows the new "1" row.
                                    getTemp();
                                }
                                else if (bor1 == false && bor2 == true)//电机状态是灭, 下料成功信号是亮
                                {
                                    // When the motor is off but coil 24 is on, the coil is reset
                                    // to false through NModbus before the rows are marked "3".
                                    // Otherwise the next check would see the same completion
                                    // again. When the motor coil is on, neither branch runs.
                                    using (TcpClient tcpClient = new TcpClient(ipAddress, Convert.ToInt32(port)))
                                    {
                                        ModbusIpMaster master = ModbusIpMaster.CreateIp(tcpClient);
                                        byte slaveId = Convert.ToByte(1);
                                        bool state = false;
                                        ushort address = Convert.ToUInt16("24");
                                        master.WriteSingleCoil(slaveId, address, state);
                                        updateTemp(tempResion.ToString(), "3");
                                        getTemp();
                                        if (storeTastes != null && storeTastes.Count() > 0)
                                        {
                                            readDdata();
                                            updateTemp(storeTastes[0].CORNET.ToString(), "1");
                                        }
                                        getTemp();
                                    }
                                }
                            }
                        }
                        else
                        {
                            logger.Error("Pay sendingSeasoning:门店" + storeId + "下料机IP和端口不通，无法推送到下料机！");
                        }
                    }
                    catch (Exception)
                    {
                        // Errors from the probe, the connection or the Modbus exchange end the
                        // method here without logging. The outer catch only sees errors from the
                        // first getTemp.
                        return;
                    }
                }
            }
            catch (Exception ex)
            {
                logger.Error("Pay sendingSeasoning:" + ex.Message + "获取导致当前异常的示例：" + ex.InnerException);
            }
        }
        /// <summary>   
        /// 检查IP地址端口是否可用 通
        /// </summary>  
        public static bool IsPortOpen(string ip, int port)
        {
            try
            {
                using (TcpClient client = new TcpClient())
                {
                    // These timeouts apply to reads and writes only, so Connect waits on the
                    // system connect timeout.
                    client.ReceiveTimeout = 3000;
                    client.SendTimeout = 3000;
                    // IPAddress.Parse accepts only a literal address. A host name throws, and the
                    // method returns false like any failed connect.
                    client.Connect(IPAddress.Parse(ip), port);
                    return client.Connected;
                }
            }
            catch (Exception)
            {
                return false;
            }
        }
        /// <summary>
        /// 读取缓存表信息推送到下料机
        /// </summary>
        private void readDdata()
        {
            try
            {
                using (TcpClient tcpClient = new TcpClient(ipAddress, Convert.ToInt32(port)))
                {
                    ModbusIpMaster master = ModbusIpMaster.CreateIp(tcpClient);
                    byte slaveId = Convert.ToByte(1);
                    // Only the first row of storeTastes is sent, so callers must have checked that
                    // the list is not empty. CORNET must parse as uint and FORMULA_TYPE as ushort,
                    // otherwise the catch logs the error and nothing is written.
                    string discharge = storeTastes[0].CORNET;//盒子编号
                    ushort dressingType = ushort.Parse(storeTastes[0].FORMULA_TYPE.ToString());//口料方式
                    ushort dressingTypeaddress = Convert.ToUInt16("10");//口层方式地址
                    uint uintValue = uint.Parse(discharge);
                    ushort address = Convert.ToUInt16("11");
                    // The 32-bit box number is split into two 16-bit registers, low word first, at
                    // addresses 11 and 12. For 70000, the low word is 4464 and the high word is 1.
                    ushort lowWord = (ushort)(uintValue & 0xFFFF);
                    ushort highWord = (ushort)((uintValue >> 16) & 0xFFFF);
                    bool state = true;
                    ushort dischargeaddress = Convert.ToUInt16("20");//盒子编号地址
                    // The coil at 20 is written last. If either register write throws, the coil is
                    // never set for that push.
                    master.WriteSingleRegister(slaveId, dressingTypeaddress, dressingType);//写单个保持寄存器
                    master.WriteMultipleRegisters(slaveId, address, new[] { lowWord, highWord });//写多个寄存器
                    master.WriteSingleCoil(slaveId, dischargeaddress, state);//写单个线圈
                    logger.Debug("支付界面推送成功！");
                }
            }
            catch (Exception ex)
            {
                logger.Error("Pay readDdata:" + ex.Message + "获取导致当前异常的示例：" + ex.InnerException);
            }
        }

        /// <summary>
        /// 下料状态修改
        /// </summary>
        /// <param name="dischargeId"></param>
        /// <param name="status"></param>
        private void updateTemp(string dischargeId, string status)
        {
            try
            {
                StringBuilder sqlbuilder = new StringBuilder();
                // Every row whose cornet matches gets the new status, not just one. Statuses "2"
                // and "3" fall outside getTemp's filter, so those rows leave storeTastes on the
                // next reload.
                sqlbuilder.Append(" update ZY_STORE_TASTE_TEMP set STATUS='" + quoteSqlValue(status) + "'   ");
                sqlbuilder.Append(" where cornet='" + quoteSqlValue(dischargeId) + "' ");
                DataBase db = new DataBase();
                db.update(sqlbuilder.ToString());
            }
            catch (Exception ex)
            {
                logger.Error("Pay updateTemp:" + ex.Message + "获取导致当前异常的示例：" + ex.InnerException);
            }
        }

        /// <summary>
        /// 删除挂单数据
        /// </summary>
        /// <param name="pauseOrderId"></param>
        public void deleteTakeOrder(string pauseOrderId)
        {
            try
            {
                // A null id passes this test but is bound as "", so the DELETE statements match
                // nothing.
                if (pauseOrderId != "")
                {
                    StringBuilder sb = new StringBuilder();
                    // Both DELETE statements are sent as one batch sharing the single parameter,
                    // so the order header and its items are removed together inside one
                    // transaction.
                    sb.Append(@" DELETE FROM PAUSE_ORDER WHERE PAUSE_ORDER_ID =@PAUSE_ORDER_ID ");
                    sb.Append(@" DELETE FROM PAUSE_ORDER_ITEM WHERE PAUSE_ORDER_ID =@PAUSE_ORDER_ID ");
                    System.Data.SqlClient.SqlParameter[] parameters = new System.Data.SqlClient.SqlParameter[]
                    {
                        new System.Data.SqlClient.SqlParameter("@PAUSE_ORDER_ID", pauseOrderId ?? "")
                    };
                    DataBase db = new DataBase();
                    var sqlConnection = db.GetSqlConnection();
                    using (var transaction = sqlConnection.BeginTransaction())
                    {
                        int result = db.updateData(sb.ToString(), parameters, sqlConnection, transaction);
                        // The transaction commits only when updateData returns a positive count.
                        // Otherwise it is disposed uncommitted, which rolls it back, and db.Close
                        // is reached only on the commit path.
                        if (result > 0)
                        {
                            transaction.Commit();
                            db.Close();
                        }
                    }
                }
                else
                {
                    TipsDialog.show("提示信息", "提单单号为空！");
                    TipsDialog.second = 3;
                    TipsDialog.dialog.timer1.Enabled = true;
                    return;
                }
            }
            catch (Exception ex)
            {
                logger.Error("Pay deleteTakeOrder:" + ex.Message + "获取导致当前异常的示例：" + ex.InnerException);
                TipsDialog.show("提示信息", "提单成功后删除数据失败，请再试一次！");
                TipsDialog.second = 3;
                TipsDialog.dialog.timer1.Enabled = true;
            }
        }

        /// <summary>
        /// 获取监控设备
        /// </summary>
        /// <returns></returns>
        private string getMonitEquipment()
        {
            // The method returns "" when the store row is missing or its MONIT_EQUIPMENT is empty,
            // and capture treats "" as no device configured.
            string monitEquipment = "";
            DataBase db = new DataBase();
            StringBuilder sb = new StringBuilder();
            sb.Append(" SELECT * FROM PRODUCT_STORE WHERE PRODUCT_STORE_ID=@PRODUCT_STORE_ID");
            System.Data.SqlClient.SqlParameter[] parameters = new System.Data.SqlClient.SqlParameter[]
            {
                new System.Data.SqlClient.SqlParameter("@PRODUCT_STORE_ID", UserLoginModel.PRODUCT_STORE_ID ?? "")
            };
            List<ProductStore> productStoreList = db.GetDataSql<ProductStore>(sb.ToString(), parameters);
            if (productStoreList != null && productStoreList.Count > 0)
            {
                if (!string.IsNullOrEmpty(productStoreList[0].MONIT_EQUIPMENT))
                {
                    monitEquipment = productStoreList[0].MONIT_EQUIPMENT;
                }
            }
            return monitEquipment;
        }

        /// <summary>
        /// 抓拍
        /// </summary>
        /// <param name="obj"></param>
        private void capture(object obj)
        {
            try
            {
                // This local saleOrderId hides the form field of the same name, so the order id
                // comes only from obj.
                string saleOrderId = (string)obj;
                string monitEquipment = getMonitEquipment();
                // The order type is fixed at "R", and the log texts describe this as a snapshot
                // for a return transaction.
                string orderType = "R";
                if (!string.IsNullOrEmpty(monitEquipment))
                {
                    // The request body is form-style text built by plain concatenation of store
                    // id, order id, device serial and order type.
                    string reqUrl = "storeId=" + UserLoginModel.PRODUCT_STORE_ID + "&orderId=" + saleOrderId + "&deviceSerial=" + monitEquipment + "&orderType=" + orderType;
                    logger.Info("退货交易完成进行监控图片抓拍" + reqUrl);
                    // "capture" is appended directly to the STORE_CAPTURE system parameter, so
                    // that parameter has to end with the path separator. The reply is only logged.
                    string captureStore = SystemCommon.getStringSystemParam("STORE_CAPTURE");
                    string captureBack = RestClient.returnPost(captureStore + "capture", reqUrl);
                    logger.Info("退货抓拍返回结果：" + captureBack);
                }
                else
                {
                    logger.Info("门店号为：" + UserLoginModel.PRODUCT_STORE_ID + "，设备号未维护：" + monitEquipment);
                }
            }
            catch (Exception ex)
            {
                logger.Error("Pay capture:" + ex.Message + "获取导致当前异常的示例：" + ex.InnerException);
            }
        }
    }
}
