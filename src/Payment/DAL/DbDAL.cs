/*
 * Data access behind the payment BLL. One method posts member card spending to a remote member
 * service over HTTP and reads its JSON reply; the others run SQL on the local database through
 * DataBase. Each public method builds its own ReturnBaseModel and sets flag to S or F, with most
 * work inside a try/catch that turns exceptions into an F result. Lists and dates go back through
 * ref parameters. Two private helpers shape the input: getParamValue fills request fields and
 * escapeSql doubles quotes in SQL built by concatenation.
 */
using Newtonsoft.Json;
using Newtonsoft.Json.Linq;
using PosCommons.CommonMethod;
using PosCommons.Database;
using PosCommons.Model;
using PosCommons.Model.ProductModel;
using PosCommons.Model.QrcodeModel;
using PosCommons.Model.UserModel;
using PosCommons.NetWork;
using System;
using System.Collections.Generic;
using System.Data;
using System.Linq;
using System.Text;

namespace payment.DAL
{
    public class DbDAL
    {
        /// <summary>
        /// NLog logger for this class; only updateQrcodeInfo writes to it, when its update throws.
        /// </summary>
        private NLog.Logger logger = NLog.LogManager.GetCurrentClassLogger();

        /// <summary>
        /// 取参数值，不存在或为空时返回 "null"
        /// </summary>
        private static string getParamValue(Dictionary<string, string> param, string key)
        {
            // A missing key, a null value and an empty string all yield the literal text null, so
            // the request then carries, for example, memberId=null instead of leaving the field
            // out.
            if (param.ContainsKey(key) && param[key] != null && param[key].ToString().Length > 0)
            {
                return param[key];
            }
            return "null";
        }

        /// <summary>
        /// SQL 字符串中的单引号转义
        /// </summary>
        private static string escapeSql(string value)
        {
            // Doubling every single quote keeps the value inside its quoted SQL literal, for
            // example a'b becomes a''b. Null passes through unchanged, and concatenating it gives
            // an empty literal.
            return value == null ? null : value.Replace("'", "''");
        }

        /// <summary>
        /// 调用会员等值卡消费接口
        /// </summary>
        /// <param name="param">参数</param>
        /// <param name="returnData">返回对象</param>
        /// <returns></returns>
        public ReturnBaseModel useMemberPayMethod(Dictionary<string, string> param, ref Dictionary<string, object> returnData)
        {
            ReturnBaseModel returnBaseModel = new ReturnBaseModel();
            try
            {
                // The endpoint is the VIP_MEMBER_URL system parameter with member/updateCard
                // appended directly, so the parameter is expected to end with a slash.
                string url = SystemCommon.getStringSystemParam("VIP_MEMBER_URL") + "member/updateCard";
                // Builds a form-style body of thirteen fields, with values appended as they are;
                // the storeId entry of param is sent under the name productStoreId.
                string hmDataparam = "memberId=" + getParamValue(param, "memberId") +
                                     "&orderId=" + getParamValue(param, "orderId") +
                                     "&valueCardId=" + getParamValue(param, "valueCardId") +
                                     "&productStoreId=" + getParamValue(param, "storeId") +
                                     "&cashAmount=" + getParamValue(param, "cashAmount") +
                                     "&rebateAmount=" + getParamValue(param, "rebateAmount") +
                                     "&cType=" + getParamValue(param, "cType") +
                                     "&cardId=" + getParamValue(param, "cardId") +
                                     "&cardType=" + getParamValue(param, "cardType") +
                                     "&equityId=" + getParamValue(param, "equityId") +
                                     "&equityType=" + getParamValue(param, "equityType") +
                                     "&flag=" + getParamValue(param, "flag") +
                                     "&score=" + getParamValue(param, "score");

                string requestResult = RestClient.post(url, hmDataparam);
                JObject returnValues = (JObject)JsonConvert.DeserializeObject(requestResult, typeof(JObject));
                // status is parsed as a JSON number, and Json.NET reads integers as long. A
                // missing or non-integer status therefore throws, and the catch returns the
                // exception message.
                long status = (long)JsonConvert.DeserializeObject(returnValues["status"].ToString());
                string returnData1 = "";
                if (status == 0)
                {
                    returnData1 = returnValues["data"].ToString();
                    // Status 0 alone does not mean success. The data text must also contain 成功,
                    // and anything else is reported as a failed spend or refund.
                    if (returnData1.Contains("成功"))
                    {
                        returnBaseModel.flag = "S";
                        return returnBaseModel;
                    }
                    else
                    {
                        returnBaseModel.flag = "F";
                        returnBaseModel.msg = "系统异常，会员消费或退款失败,请稍后再试!";
                        return returnBaseModel;
                    }
                }
                else//状态出错
                {
                    string strError = "系统异常,请稍后再试!";
                    returnBaseModel.flag = "F";
                    returnBaseModel.msg = strError;
                    return returnBaseModel;
                }
            }
            catch (Exception ex)
            {
                // Network, parsing and cast errors all end here, and the raw exception message
                // goes back to the caller.
                returnBaseModel.flag = "F";
                returnBaseModel.msg = ex.Message;
                return returnBaseModel;
            }
        }

        /// <summary>
        /// 修改商品二维码信息状态
        /// </summary>
        /// <param name="qrcodeInfo"></param>
        /// <returns></returns>
        public ReturnBaseModel updateQrcodeInfo(QrcodeInfo qrcodeInfo)
        {
            ReturnBaseModel returnBaseModel = new ReturnBaseModel();
            StringBuilder strSql = new StringBuilder();
            Dictionary<string, object> dic = new Dictionary<string, object>();
            // These values bind to the @ names in the UPDATE; saleStamp records the local time of
            // this call.
            dic.Add("status", qrcodeInfo.status);
            dic.Add("saleStamp", DateTime.Now);
            dic.Add("qrcodeCode", qrcodeInfo.qrcodeCode);
            DataBase database = new DataBase();
            // IS_SYNC is set to '0' on every status change, whatever its previous value.
            strSql.Append("UPDATE QRCODE_INFO SET STATUS = @status , IS_SYNC = '0', SALE_STAMP = @saleStamp WHERE QRCODE_CODE = @qrcodeCode ");
            try
			{
				// DataBase.update takes statements and parameter sets as parallel lists matched by
				// index, so the single statement pairs with dic.
				List<string> statements = new List<string>();
				List<Dictionary<string, object>> parameterSets = new List<Dictionary<string, object>>();
				statements.Add(strSql.ToString());
				parameterSets.Add(dic);
				bool updated = database.update(statements, parameterSets);
				if(updated == true)
				{
					returnBaseModel.flag = "S";
					return returnBaseModel;
				}
				else
				{
					// A false result sets only flag F; msg is not filled.
					returnBaseModel.flag = "F";
				}
			}
			catch(Exception ex)
			{
				// The exception is logged rather than returned, so msg is not set on this path
				// either.
				returnBaseModel.flag = "F";
                logger.Error("修改商品二维码信息状态失败，异常信息为：" + ex.Message);
            }
            return returnBaseModel;
        }

        /// <summary>
        /// 抽奖所需信息
        /// </summary>
        /// <param name="amount"></param>
        /// <param name="sweepList"></param>
        /// <returns></returns>
        public ReturnBaseModel getSWEEPSTAKES(decimal? amount, ref List<SweepstakesAwardsNameDto> sweepList)
        {
            ReturnBaseModel returnBaseModel = new ReturnBaseModel();
            try
            {
                // Selects draws whose window contains the database's current time, with
                // ACTIVITY_STATES 0, in the UserLoginModel.GEO_ID city, and with AMOUNT at or
                // below the sale amount. For example, a sale of 50 matches draws with AMOUNT 30 or
                // 50 but not 80. A null amount adds nothing after <=, and the resulting database
                // error is caught below.
                string str = @"SELECT SD.SWEEPSTAKES_ID,SD.SWEEPSTAKES_NAME 
                                    FROM SWEEPSTAKES_DOC SD LEFT JOIN SWEEPSTAKES_CITY SC ON SC.SWEEPSTAKES_ID=SD.SWEEPSTAKES_ID
                                    WHERE GETDATE() BETWEEN SD.START_DATE AND SD.END_DATE AND SD.ACTIVITY_STATES=0 AND SC.CITY='" + escapeSql(UserLoginModel.GEO_ID) + "' AND SD.AMOUNT<= " + amount;
                DataBase database = new DataBase();
                sweepList = database.getModelList<SweepstakesAwardsNameDto>(str);
                // F here means no matching draw came back, which is not the same as a query error;
                // errors take the catch path with the exception message.
                if (sweepList != null && sweepList.Count > 0)
                {
                    returnBaseModel.flag = "S";
                    return returnBaseModel;
                }
                else
                {
                    returnBaseModel.flag = "F";
                    returnBaseModel.msg = "获取小票抽奖信息失败！";
                    return returnBaseModel;
                }

            }
            catch (Exception ex)
            {
                returnBaseModel.flag = "F";
                returnBaseModel.msg = ex.Message;
                return returnBaseModel;
            }


        }

        //获取门店过账日期
        public ReturnBaseModel getPostingData(string storeId, ref DateTime postingDate)
        {
            DataBase dataBase = new DataBase();
            ReturnBaseModel returnBaseModel = new ReturnBaseModel();
            string selectsql = "SELECT * FROM POSTING_DATE WHERE PRODUCT_STORE_ID = '" + escapeSql(storeId) + "'";

            try
            {
                DataRow dataRow = dataBase.GetDataRow(selectsql);
                // A store with no row, or with a null POSTING_DATE, gets a new row dated today.
                if (dataRow == null || dataRow.IsNull("POSTING_DATE"))
                {
                    // Converting through a yyyy-MM-dd string drops the time part, so now holds
                    // today at midnight.
                    DateTime now = Convert.ToDateTime((DateTime.Now.ToString("yyyy-MM-dd")));
                    // This positional INSERT depends on the table's column order: store id, then
                    // five values set to today, then a final '0'.
                    string insertsql = "INSERT INTO POSTING_DATE VALUES('" + escapeSql(storeId) + "','" + now.ToString()
                                                                                            + "','" + now.ToString()
                                                                                            + "','" + now.ToString()
                                                                                            + "','" + now.ToString()
                                                                                            + "','" + now.ToString()
                                                                                            + "','0' )";
                    // This update overload returns an affected row count. Any count other than 1
                    // returns F with a message.
                    int flag = dataBase.update(insertsql);
                    if (flag != 1)
                    {
                        returnBaseModel.flag = "F";
                        returnBaseModel.msg = "创建该门店过账日期失败";
                        return returnBaseModel;
                    }
                    // postingDate is set to today only when the insert affected exactly one
                    // row.
                    postingDate = now;
                }
                else
                {
                    // An existing row supplies its stored POSTING_DATE as is, including any time
                    // part.
                    postingDate = Convert.ToDateTime(dataRow["POSTING_DATE"]);
                    returnBaseModel.flag = "S";
                }
                returnBaseModel.flag = "S";
                return returnBaseModel;

            }
            catch (Exception exp)
            {

                // Query, insert and conversion errors end here, and postingDate keeps the caller's
                // value on this path.
                returnBaseModel.flag = "F";
                returnBaseModel.msg = exp.Message;
                return returnBaseModel;

            }

        }
    }
}
