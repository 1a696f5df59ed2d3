// Stand-in for the POS host's PosCommons.Card: the prepaid card service (posted to the URL in
// pos.ini [Card] url) and the desktop card reader's driver (mwrf32.dll, not on this machine).
using System.Collections.Generic;
using System.Runtime.InteropServices;
using System.Text;
using Newtonsoft.Json;
using PosCommons.NetWork;

namespace PosCommons.Card
{
    /// <summary>An answer of the card service: status "0" when it answered, and what it said.</summary>
    public class CardResponse<TJson>
    {
        public string status { get; set; }
        public TJson jsonOut { get; set; }
    }

    public class CurrentResponseModel : CardResponse<CurrentResponseModel.ReturnJson>
    {
        public class ReturnJson
        {
            public string flag { get; set; }
            public string msg { get; set; }
        }
    }

    public class ResponseModel : CardResponse<ResponseModel.ReturnJson>
    {
        public class ReturnJson
        {
            public List<CardInfo> data { get; set; }
        }
    }

    public class GetCardData
    {
        /// <summary>Charges or refunds a card.</summary>
        public static CurrentResponseModel changeCardValue(JsonStr request)
        {
            return Call<CurrentResponseModel, CurrentResponseModel.ReturnJson>("changeCardValue", request);
        }

        public static ResponseModel queryCardStatus(CardsParam request)
        {
            return Call<ResponseModel, ResponseModel.ReturnJson>("queryCardStatus", request);
        }

        /// <summary>Posts the request to the service; when it can't be reached, status is "1" and jsonOut says flag "F" with the reason.</summary>
        private static TModel Call<TModel, TJson>(string method, object request) where TModel : CardResponse<TJson>, new()
        {
            string url = OperateIniFile.OperateIniFile.ReadIniData("Card", "url", "", @".\pos.ini");
            string answer = RestClient.post(url + method, JsonConvert.SerializeObject(request));
            bool failed = answer.StartsWith("网络异常");
            if (failed) answer = JsonConvert.SerializeObject(new { flag = "F", msg = answer });
            return new TModel { status = failed ? "1" : "0", jsonOut = JsonConvert.DeserializeObject<TJson>(answer) };
        }
    }

    /// <summary>The card reader driver's calls.</summary>
    public class CardHelper
    {
        [DllImport("mwrf32.dll")] public static extern int rf_usbopen();
        [DllImport("mwrf32.dll")] public static extern int rf_usbclose(int icdev);
        [DllImport("mwrf32.dll")] public static extern int rf_beep(int icdev, int msec);
        [DllImport("mwrf32.dll")] public static extern int rf_card(int icdev, int mode, byte[] snr);
        [DllImport("mwrf32.dll")] public static extern int rf_authentication(int icdev, int mode, int secnr);
        [DllImport("mwrf32.dll")] public static extern int rf_read(int icdev, int adr, byte[] data);
    }

    public class CardOperation
    {
        /// <summary>The card on the reader as hex, or "寻卡失败" when there is no reader or card.</summary>
        public static string ReadCard()
        {
            int icdev = CardHelper.rf_usbopen();
            if (icdev <= 0) return "寻卡失败";
            try
            {
                byte[] snr = new byte[5], data = new byte[16];
                if (CardHelper.rf_card(icdev, 1, snr) != 0 || CardHelper.rf_authentication(icdev, 0, 1) != 0
                    || CardHelper.rf_read(icdev, 4, data) != 0)
                    return "寻卡失败";
                StringBuilder hex = new StringBuilder();
                foreach (byte b in data) hex.Append(b.ToString("X2"));
                return hex.ToString();
            }
            finally
            {
                CardHelper.rf_usbclose(icdev);
            }
        }
    }
}
