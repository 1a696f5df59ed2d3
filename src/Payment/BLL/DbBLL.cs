/*
 * Static entry points for payment data work: member value-card spending, QR code status changes,
 * receipt sweepstakes lookup and store posting dates. Each method creates a new DAL.DbDAL and
 * passes its arguments straight through, so calls share no state. Results come back as the DAL's
 * ReturnBaseModel plus whatever the DAL writes into the ref parameters.
 */
using PosCommons.Database;
using PosCommons.Model;
using PosCommons.Model.ProductModel;
using PosCommons.Model.QrcodeModel;
using System;
using System.Collections.Generic;

namespace payment.BLL
{
    public class DbBLL
    {
        /// <summary>
        /// 调用会员等值卡消费接口
        /// </summary>
        /// <param name="param"></param>
        /// <param name="returnData"></param>
        /// <returns></returns>
        public static ReturnBaseModel useMemberPayMethod(Dictionary<string, string> param, ref Dictionary<string, object> returnData)
        {
            // returnData is passed on by ref, so anything the DAL assigns to it reaches the
            // caller.
            DAL.DbDAL dbDAL = new DAL.DbDAL();
            return dbDAL.useMemberPayMethod(param, ref returnData);
        }


        /// <summary>
        /// 修改商品二维码信息状态
        /// </summary>
        /// <param name="qrcodeInfo"></param>
        /// <returns></returns>
        public static ReturnBaseModel updateQrcodeInfo(QrcodeInfo qrcodeInfo)
        {
            DAL.DbDAL dbDAL = new DAL.DbDAL();
            return dbDAL.updateQrcodeInfo(qrcodeInfo);
        }
        /// <summary>
        /// 获取抽奖信息
        /// </summary>
        /// <param name="amount"></param>
        /// <param name="sweepList"></param>
        /// <returns></returns>
        public static ReturnBaseModel getSWEEPSTAKES(decimal? amount, ref List<SweepstakesAwardsNameDto> sweepList)
        {
            // The DAL replaces sweepList with its query result, which may be null or empty; the
            // flag is then F.
            DAL.DbDAL dbDAL = new DAL.DbDAL();
            return dbDAL.getSWEEPSTAKES(amount, ref sweepList);
        }

        /// <summary>
        /// 获取门店过账日期
        /// </summary>
        /// <param name="storeId"></param>
        /// <param name="postingDate"></param>
        /// <returns></returns>
        public static ReturnBaseModel getPostingData(string storeId, ref DateTime postingDate)
        {
            // On any F result postingDate keeps the caller's value, because the DAL assigns it
            // only on success.
            DAL.DbDAL dbDAL = new DAL.DbDAL();
            return dbDAL.getPostingData(storeId, ref postingDate);
        }

    }
}
