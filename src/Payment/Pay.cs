/*
 * Pay is the checkout form for a sale or a return. The constructor stores the caller's flags and
 * creates a new order UUID. It then asks an external Sale or Return module, through DllInvoke, for
 * member or return data, and calls queryOnePro to fill the payment method buttons from the
 * database, or from a built-in list when no rows come back. Category buttons are labelled from
 * parameter rows, and click handlers are attached last, so the buttons that get handlers are the
 * ones queryOnePro produced. The constructor must add the member coupon method to payMethodList
 * before queryOnePro runs, because queryOnePro reloads the list and carries that entry over.
 */
using System;
using System.Collections.Generic;
using System.Linq;
using System.Text;
using System.Windows.Forms;
using PosCommons.Module;
using PosCommons.Database;
using System.Runtime.InteropServices;
using System.Net.Sockets;
using PosCommons.Moudule;
using PosCommons.Module;
using Newtonsoft.Json;
using PosCommons.Moudule.DLL;
using DevExpress.XtraEditors;
using PosCommons.Database.DAL;
using PosCommons.Database.BLL;
using PosCommons.Model.ProductModel;
using System.IO.Ports;
using PosCommons.UI;
using PosCommons.Model.UserModel;
using PosCommons.Model.Temp;
using NLog;
using PosCommons.UUID;
using PosCommons.Model.StoreModel;
using PosCommons.Model;
using PosCommons.OperateIniFile;
using PosCommons.FW;
using PosCommons.Remote;
using System.Runtime.Remoting.Messaging;
using DevExpress.XtraGrid.Columns;
using POS.Desktop.DC.Dispatch;
using POS.Desktop.Util;
using HslCommunication.ModBus;
using System.Management;
using PosCommons.Model.PromotionsModel;
namespace payment
{
    // 当前支付处理类
    public partial class Pay :PosCommons.Moudule.BaseForm
    {
        /// <summary>
        /// Native cash drawer entry point, using stdcall and ANSI marshaling; its int return value
        /// is passed back unchanged.
        /// </summary>
        [DllImport("pos_ad_dll.dll", EntryPoint = "OpenCashDrawerEx", CharSet = CharSet.Ansi, CallingConvention = CallingConvention.StdCall)]
        public static extern int OpenCashDrawerEx();
        /// <summary>
        /// Native payment call: charIn is the request, and the reply is written into charOut's
        /// buffer, so a caller must give the StringBuilder enough capacity for the reply.
        /// </summary>
        [DllImport("APay.dll", EntryPoint = "PayTrans", CharSet = CharSet.Ansi, CallingConvention = CallingConvention.StdCall)]
        public static extern int PayTrans(string charIn, StringBuilder charOut);

        /// <summary>
        /// Read once per form instance from the System section of the ini file.
        /// </summary>
        private String scaleId = PosCommons.Module.UtilCommons.iniReadValue("System", "scaleId");
        private string path = Application.StartupPath;

        public PosCommons.Moudule.BaseMainForm m_frm { get; set; }
        /// <summary>
        /// Order total kept as a string, starting at "0".
        /// </summary>
        public string wholeOrderPrice = "0";
        private Boolean isCancel = false;

        public string partyId = null;
        public string ftoken = null;
        public string barCode = null;
        public string NFCBarCode = null;
        public string assetId = null;
        public string customerId = "";
        public string saleStatusWin = "";  //添加支付方式标记
        public string otherPromoShareWin = ""; //是否一点共用
        public string lblmemberLeftMoneyWin = "";

        public string memberLeftMoney = string.Empty;

        public Dictionary<string, string> preOrderDic = null;     //预定返回参数
        public string isHy = string.Empty;      //是否会员
        public string isShare = string.Empty;   //是否共用优惠
        /// <summary>
        /// Sale lines for the current order, which the caller fills.
        /// </summary>
        public List<PosCommons.Model.ProductModel.SaleItem> itemList = new List<PosCommons.Model.ProductModel.SaleItem>();

        /// <summary>
        /// Payments entered so far against the order.
        /// </summary>
        public List<PosCommons.Model.ProductModel.PayItem> payList = new List<PosCommons.Model.ProductModel.PayItem>();
        //支付方式列表
        private List<PosCommons.Model.ProductModel.PayMethods> payMethodList = new List<PosCommons.Model.ProductModel.PayMethods>();
        //外卖支付方式列表
        private List<PosCommons.Model.ProductModel.PayMethods> takeOutPayMethodList = new List<PosCommons.Model.ProductModel.PayMethods>();
        //支付方式按钮列表
        private List<PosCommons.UI.PayMethodBtn> btnList = new List<PosCommons.UI.PayMethodBtn>();
        //外卖支付方式按钮列表
        private List<PosCommons.UI.PayMethodBtn> takeOutBtnList = new List<PosCommons.UI.PayMethodBtn>();
        public List<PosCommons.Model.ProductModel.PaymentModel> payItems = new List<PosCommons.Model.ProductModel.PaymentModel>();
        public List<MiyaPaymentModel> miyaPayItems = new List<PosCommons.Model.ProductModel.MiyaPaymentModel>();

        /// <summary>
        /// Falls back to an empty string when nobody is logged in, so later string use never sees
        /// null.
        /// </summary>
        private string partId = (UserLoginModel.USER_LOGIN_ID == null ? "" : UserLoginModel.USER_LOGIN_ID);      //servier端登录

        /// <summary>
        /// storeId and geo_Id are copied at construction, so later changes to UserLoginModel do not
        /// reach an open form.
        /// </summary>
        string storeId = UserLoginModel.PRODUCT_STORE_ID;
        string geo_Id = UserLoginModel.GEO_ID;
        public string shouldPayAmount;
        public string pasueInDate = "";
        public string saleOrderId = null;
        public string payType = null;
        public string serialNum = "";
        public string wmbs = "";
        /// <summary>
        /// Used by queryOnePro; the constructor's category query uses a separate local DataBase
        /// declared there.
        /// </summary>
        private DataBase db = new DataBase();

        public object obj;

        public List<string> payItemListMethod = new List<string>();
        /// <summary>
        /// res receives the Sale module output (cast to OutRes), and reRes receives the Return
        /// module output (cast to OutResReturn); each is filled only on its own branch.
        /// </summary>
        object res = null;
        object reRes = null;
        public string maxMoney = "";
        public string paymentId = "";
        public string orderShouldPay;
        public string orderPaid;
        public string orderOriginalAmount;
        public string orderPromoId;
        public string orderPromoName;
        public string promoAmount;
        public string discountAmount;
        private Logger logger = LogManager.GetCurrentClassLogger();
        public List<string> promoList = new List<string>();
        public List<string> promoListAmount = new List<string>();
        private int currentItemPage = 1;

        public string orderPromoIntegral;

        public bool isReturnAllPoints = false;
        public string returnPoints;
        public string returnPartyId;

        public string partyIntegral;
        public string integralConsumePercent;
        public string integralReturnPercent;
        public string isAllowIntegral;
        public string integralPayAmount = "0";


        public Dictionary<string, object> memberData = new Dictionary<string, object>();
        public string memberId;
        public Dictionary<string, object> memberDiscountData = new Dictionary<string, object>();

        public string language = "";

        public string orderId = null;
        public string takeNo = null;
        public string tokenStr;
        public string phoneCrm = string.Empty;    //电话号码或会员卡号

        public decimal giftAmout = 0;
        public string couponType = string.Empty;      //优惠券类型
        public List<CouponModel> couponList = new List<CouponModel>();
        /// <summary>
        /// Nullable, starting at zero.
        /// </summary>
        private decimal? malingAmout = 0;
        /// <summary>
        /// Starts null.
        /// </summary>
        private ChangeDialog dialog = null;
        private string resultCoupon = string.Empty;      //优惠券处理结果（失败信息）
        private List<ProductBtn> buttons = null;
        private List<ProductCategory> categoryList = null;

        /// <summary>
        /// Passed as the parameter set for the payment method query, and cleared once methods load
        /// successfully.
        /// </summary>
        Dictionary<string, object> parmDictionary = new Dictionary<string, object>();
        /// <summary>
        /// Holds the four category buttons in the order categoryBtn1 to categoryBtn4, filled in the
        /// constructor.
        /// </summary>
        private List<SoundButton> cbuttons = new List<SoundButton>();
        private int currentGoodsPage = 1;
        private int currentCategoryPage = 1;
        public string takeOutId = "";
        public DateTime takeawayDate = DateTime.Now.Date;
        public string restful = "";
        public decimal change = 0;
        public List<object> listPromoMoney = new List<object>();
        public decimal sumMoney = 0;
        public string promoRebateStr = "0";
        public string waimaiTypeStr = "";
        public string takeType = "";
        public string pingJiaStatua = "";
        public List<PosCommons.Model.ProductModel.SaleItem> winSaleItemList = new List<PosCommons.Model.ProductModel.SaleItem>();
        //初始化的时候加载ip
        string strEvaluatorIP = PosCommons.OperateIniFile.OperateIniFile.ReadIniData("Evaluator", "evaluatorIP", "", @".\pos.ini");
        public int promoLineCount = 0;

        /// <summary>
        /// Stays null until a connection is created.
        /// </summary>
        ModbusTcpNet busTcpClient = null;

        List<ZyStoreTasteTempModel> storeTastes = new List<ZyStoreTasteTempModel>();
        /// <summary>
        /// Both values stay strings; they are empty when the ini keys are missing.
        /// </summary>
        string ipAddress = PosCommons.OperateIniFile.OperateIniFile.ReadIniData("System", "blankingIp", "", @".\pos.ini");
        string port = PosCommons.OperateIniFile.OperateIniFile.ReadIniData("System", "blankingPort", "", @".\pos.ini");
        string networkStr = "";

        public string tempTxt1 = @"|233|TAG[12]";
        public string failLineTag = @"|228|TAG[3C]";
        public string failMessage = "";
        public List<string> temporaryList = new List<string>();


        //用户保存积分
        public List<ZYPosIntegral> zYPosIntegralsList = new List<ZYPosIntegral>();

        /// <summary>
        /// x and y record the form size right after InitializeComponent and before setTag, giving
        /// the designed size as the reference.
        /// </summary>
        private float x;
        private float y;
        private System.ComponentModel.IContainer components = null;
        private Panel panel1;
        private TableLayoutPanel tableLayoutPanel1;
        private Label label1;
        private Panel panel2;
        public Label label1_change;
        private Label label13;
        private Label label10;
        private Label label7;
        public Label label4;
        private Label label2;
        public Label label_paid;
        public DevExpress.XtraGrid.GridControl gridControl1;
        public DevExpress.XtraGrid.Views.Grid.GridView gridView1;
        private GridColumn gridColumn1;
        private GridColumn gridColumn2;
        private GridColumn gridColumn3;
        private GridColumn gridColumn4;
        private TableLayoutPanel tableLayoutPanel2;
        private Panel panel3_promoInfo;
        private ListBox listBox_promoInfo;
        private Label label5;
        private Label label6;
        private Button button1;
        private Button button2;
        private Label label8;
        public Label label_stillPay;
        private SimpleButton takeUpBtn;
        public Panel storeChannelPanel;
        private SimpleButton simpleButton_confirm;
        private ProBtnPan proBtnPan1;
        private SimpleButton simpleButton_return;
        private SimpleButton simpleButton_allClear;
        private SimpleButton simpleButton_oneClear;
        private UpDownButton upDownButton2;
        private TableLayoutPanel tableLayoutPanel3;
        public Panel channelTabPanel;
        private SoundButton categoryBtn3;
        private SoundButton categoryBtn4;
        private SoundButton categoryBtn1;
        private SoundButton categoryBtn2;
        private Label label9;
        private Label label3;


        #region Windows API

        /// <summary>
        /// Win32 call that sets the process working set limits; it returns false on failure.
        /// </summary>
        [DllImport("kernel32.dll")]

        private static extern bool SetProcessWorkingSetSize(IntPtr process, int minSize, int maxSize);

        #endregion
        /// <summary>
        /// Designer-only construction: sets the size reference and tags, but loads no payment
        /// methods and attaches no handlers.
        /// </summary>
        public Pay()
        {
            InitializeComponent();
            x = this.Width;
            y = this.Height;
            setTag(this);
        }
        /// <summary>
        /// payType null means a sale, and any non-null value takes the return branch. An empty
        /// payType also takes the return branch but leaves label1 unchanged. The saleStatus value
        /// "2" marks takeaway.
        /// </summary>
        public Pay(object o, string payType, string saleOrderIdJK, string saleStatus, string otherPromoShare, string lblmemberLeftMoney)
        {
            InitializeComponent();
            x = this.Width;
            y = this.Height;
            this.saleStatusWin = saleStatus;
            this.otherPromoShareWin = otherPromoShare;
            // Payment1 and Payment hand no balance flag (null); the clear buttons test it with Contains.
            this.lblmemberLeftMoneyWin = lblmemberLeftMoney ?? "";
            setTag(this);
            this.obj = o;
            this.saleOrderId = saleOrderIdJK;
            // Each form instance gets a fresh sale order id, separate from the saleOrderIdJK
            // passed in.
            orderId = SetUpUUID.getSaleOrderUUID();
            DataBase db = new DataBase();

            // Only a non-empty payType is shown in label1.
            if (payType != null && payType != "")
            {
                this.payType = payType;
                this.label1.Text = payType;
            }

            // In sale mode both partyId and phoneCrm take the member id returned by the Sale
            // module.
            if (payType == null)
            {
                DllInvoke.Invoke("Sale.dll", "Sale.Run", "SalePanel", new object[] { obj }, out res);
                partyId = ((OutRes)res).partyId;
                phoneCrm = ((OutRes)res).partyId;
                partyIntegral = ((OutRes)res).partyIntegral;
                integralConsumePercent = ((OutRes)res).integralConsumePercent;
            }
            else
            {
                // In return mode the return serial number is fetched, and takeType is set here; it
                // is read later only when payType is the return label.
                DllInvoke.Invoke("Return.dll", "Return.Run", "getReturnGoodsParam", new object[] { obj }, out reRes);
                serialNum = ((OutResReturn)reRes).serialNum;
                takeType = getPaymentMethodTypeId();
            }
            // Adding PARTY_COUPON before queryOnePro matters: queryOnePro keeps only entries
            // already in payMethodList with that id.
            if (partyId != null && partyId != "")
            {
                PayMethods payMethods = new PayMethods();
                payMethods.paymentMethodTypeId = "PARTY_COUPON";
                payMethods.description = "会员优惠券";
                payMethodList.Add(payMethods);
            }
            queryOnePro();

            List<DllConstantModel> list = new List<DllConstantModel>();
            // DllControl fills list by ref. Only the first row's value is used, and
            // isAllowIntegral stays null when no row exists.
            PosCommons.Database.BLL.DbBLL.DllControl(UserLoginModel.PRODUCT_STORE_ID, "IS_ALLOW_INTEGRAL", ref list);
            if (list != null && list.Count > 0)
            {
                isAllowIntegral = list[0].CONSTANT_VALUE;
            }

            //saleStatus==2为外卖
            string queryCategory = "";
            // Same takeaway test as queryOnePro, so the categories and the payment buttons both
            // come from the '03' group; otherwise every category under FL_CODE '1010' is loaded.
            if (saleStatus == "2" || (payType != null && payType == "退 货" && takeType.Contains("_PLATFORM")))
            {
                queryCategory = "select FL_CODE,FX_CODE,FX_NAME AS categoryName  from  ZDEV_PARAM_CONTENT WHERE FL_CODE='1010'  and FX_CODE='03'  order by FX_CODE ASC;";
            }
            else
            {
                queryCategory = "select FL_CODE,FX_CODE,FX_NAME AS categoryName  from  ZDEV_PARAM_CONTENT WHERE FL_CODE='1010'  order by FX_CODE ASC;";
            }
            categoryList = db.getModelList<ProductCategory>(queryCategory);
            // With no rows, one default category is added so that at least the first category
            // button gets a label.
            if (categoryList != null && categoryList.Count > 0)
            {
            }
            else
            {
                ProductCategory pc = new ProductCategory();
                pc.categoryName = "常用支付";
                categoryList.Add(pc);
            }

            cbuttons.Add(categoryBtn1);
            cbuttons.Add(categoryBtn2);
            cbuttons.Add(categoryBtn3);
            cbuttons.Add(categoryBtn4);
            // Labels at most four buttons. For example, 2 categories label buttons 1 and 2 while
            // buttons 3 and 4 keep their designer text, and 6 categories label all four and the
            // rest go unshown.
            if (categoryList.Count < cbuttons.Count)
            {
                for (int i = 0; i < categoryList.Count; i++)
                {
                    cbuttons[i].Text = categoryList[i].categoryName;
                }
            }
            else
            {
                for (int i = 0; i < cbuttons.Count; i++)
                {
                    cbuttons[i].Text = categoryList[i].categoryName;
                }
            }
            // btnList here is the list queryOnePro took from proBtnPan1, so this must run after
            // queryOnePro.
            foreach (PayMethodBtn btn in btnList)
            {
                btn.Click += new EventHandler(btn_Click);
            }
            foreach (SoundButton sb in cbuttons)
            {
                sb.Click += new EventHandler(sb_Click);
            }
        }
        //零售支付方式
        private void queryOnePro()
        {
            try
            {
                string query = "";
                // Takeaway, or a return of a platform order, selects group '03'; otherwise group
                // '01' is used. Only the '01' query returns OTHER_NAME and INCOME_RULE, so
                // takeaway methods leave otherName and incomeRule unset.
                if (saleStatusWin == "2" || (payType != null && payType == "退 货" && takeType.Contains("_PLATFORM")))//saleStatus==2为外卖订单按付款
                {
                    query = " SELECT PMT.PAYMENT_METHOD_TYPE_ID,PMT.DESCRIPTION,PMT.MNEMONIC_CODE,PMT.DEFAULT_GL_ACCOUNT_ID ,zpc.FX_NAME,\r\n                PMT.SEQNUM,PMT.IS_CHANGE,PMT.MARK,PSPS.PREFERENTIAL_RANGE FROM PAYMENT_METHOD_TYPE\r\n                PMT, PRODUCT_STORE_PAYMENT_SETTING PSPS,ZDEV_PARAM_CONTENT zpc WHERE " +
                                    "zpc.FX_CODE = PMT.DEFAULT_GL_ACCOUNT_ID and zpc.FL_CODE = '1010' " +
                                    "AND PMT.DEFAULT_GL_ACCOUNT_ID  = '03' " +
                                    "AND PSPS.APPLY_TO_ALL_PRODUCTS='A' AND PMT.SEQNUM IS NOT NULL\r\n                " +
                                    "AND PMT.PAYMENT_METHOD_TYPE_ID = PSPS.PAYMENT_METHOD_TYPE_ID " +
                                    " ORDER BY PMT.DEFAULT_GL_ACCOUNT_ID,PMT.SEQNUM ;";
                }
                else
                {
                    query = " SELECT PMT.PAYMENT_METHOD_TYPE_ID,PMT.DESCRIPTION,PMT.MNEMONIC_CODE,PMT.DEFAULT_GL_ACCOUNT_ID ,zpc.FX_NAME,\r\n                PMT.SEQNUM,PMT.IS_CHANGE,PMT.MARK,PSPS.PREFERENTIAL_RANGE ,PMT.OTHER_NAME,PMT.INCOME_RULE FROM PAYMENT_METHOD_TYPE\r\n                PMT, PRODUCT_STORE_PAYMENT_SETTING PSPS,ZDEV_PARAM_CONTENT zpc WHERE " +
                                    "zpc.FX_CODE = PMT.DEFAULT_GL_ACCOUNT_ID and zpc.FL_CODE = '1010' " +
                                    "AND PMT.DEFAULT_GL_ACCOUNT_ID  = '01' " +
                                    "AND PSPS.APPLY_TO_ALL_PRODUCTS='A' AND PMT.SEQNUM IS NOT NULL\r\n                " +
                                    "AND PMT.PAYMENT_METHOD_TYPE_ID = PSPS.PAYMENT_METHOD_TYPE_ID " +
                                    " ORDER BY PMT.DEFAULT_GL_ACCOUNT_ID,PMT.SEQNUM ;";
                }

                List<PayMethods> memberMethods = payMethodList.FindAll(m => m.paymentMethodTypeId == "PARTY_COUPON");
                payMethodList = db.getModelList<PayMethods>(query, parmDictionary);
                // Member methods are appended only when the database returned rows; the fallback
                // path appends them itself.
                if (payMethodList != null && payMethodList.Count > 0)
                    payMethodList.AddRange(memberMethods);
                proBtnPan1.InitLayout(payMethodList, 20);
                btnList = proBtnPan1.payBtnList;
                if (payMethodList != null && payMethodList.Count > 0)
                {
                    parmDictionary.Clear();
                    // Every button the panel created is visited. Buttons beyond the method count
                    // get empty text; for example, 7 methods and 10 buttons leave buttons 8 to 10
                    // blank with no method id.
                    for (int i = 0; i < btnList.Count; i++)
                    {
                        if (i < payMethodList.Count)
                        {
                            btnList[i].Text = payMethodList[i].description;
                            btnList[i].paymentMethodTypeId = payMethodList[i].paymentMethodTypeId;
                            btnList[i].seqNum = payMethodList[i].seqNum;
                            btnList[i].isChange = payMethodList[i].isChange;
                            btnList[i].mark = payMethodList[i].mark;
                            btnList[i].preferentialRange = payMethodList[i].preferentialRange;
                            btnList[i].mnemonicCode = payMethodList[i].mnemonicCode;
                            btnList[i].otherName = payMethodList[i].otherName;
                            btnList[i].incomeRule = payMethodList[i].incomeRule;
                        }
                        else
                            btnList[i].Text = "";
                    }
                }
                else
                {
                    // Fallback for non-takeaway: five fixed methods with seqNum 0 to 4, then
                    // member methods. The layout is rebuilt so the button count matches the new
                    // list.
                    if (saleStatusWin != "2")
                    {
                        PayMethods cash = new PayMethods();
                        cash.defaultGlAccountId = "01";
                        cash.description = "现金";
                        cash.paymentMethodTypeId = "CASH";
                        cash.seqNum = "0";
                        payMethodList.Add(cash);

                        PayMethods mobilePayment = new PayMethods();
                        mobilePayment.defaultGlAccountId = "02";
                        mobilePayment.description = "移动支付";
                        mobilePayment.paymentMethodTypeId = "MOBILEPAYMENTS";
                        mobilePayment.seqNum = "1";
                        payMethodList.Add(mobilePayment);

                        PayMethods preCard = new PayMethods();
                        preCard.defaultGlAccountId = "01";
                        preCard.description = "星河预存卡";
                        preCard.paymentMethodTypeId = "PRE_CARD";
                        preCard.seqNum = "2";
                        payMethodList.Add(preCard);

                        PayMethods crdmQuanPay = new PayMethods();
                        crdmQuanPay.defaultGlAccountId = "01";
                        crdmQuanPay.description = "会员电子券";
                        crdmQuanPay.paymentMethodTypeId = "CRMQUAN_PAY";
                        crdmQuanPay.seqNum = "3";
                        payMethodList.Add(crdmQuanPay);

                        PayMethods preferentPay = new PayMethods();
                        preferentPay.defaultGlAccountId = "01";
                        preferentPay.description = "优惠";
                        preferentPay.paymentMethodTypeId = "PREFERENT_PAY";
                        preferentPay.seqNum = "4";
                        payMethodList.Add(preferentPay);
                        payMethodList.AddRange(memberMethods);

                        proBtnPan1.InitLayout(payMethodList, 20);
                        btnList = proBtnPan1.payBtnList;
                        for (int i = 0; i < btnList.Count; i++)
                        {
                            // The fallback copies only text, method id and seqNum; isChange, mark
                            // and the other fields stay at their defaults.
                            btnList[i].Text = i < payMethodList.Count ? payMethodList[i].description : "";
                            if (i < payMethodList.Count)
                            {
                                btnList[i].paymentMethodTypeId = payMethodList[i].paymentMethodTypeId;
                                btnList[i].seqNum = payMethodList[i].seqNum;
                            }
                        }
                    }
                    else
                    {
                        TipsDialog.show("提示信息", "请联系管理员增加外卖支付方式！");
                        TipsDialog.second = 3;
                        TipsDialog.dialog.timer1.Enabled = true;
                        return;
                    }
                }
            }
            catch (Exception ex)
            {
                // Errors are logged and shown, but not rethrown, so the constructor goes on to
                // label categories and attach handlers.
                logger.Error("Pay queryOnePro:" + ex.Message + "获取导致当前异常的示例：" + ex.InnerException);
                TipsDialog.show("提示信息", "加载支付按钮异常，请联系管理员！");
                TipsDialog.second = 3;
                TipsDialog.dialog.timer1.Enabled = true;
            }
        }
    }
}
