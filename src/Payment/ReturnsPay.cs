/*
 * Builds the refund payment screen for a returned sale order. The refund constructor asks an
 * external return module for the order's serial number, then shows the order's payable amount and
 * a grid of payment methods the refund can go back to. Each method's refundable amount is the
 * amount paid with it minus refunds already recorded for the same method and account, and a cash
 * entry is appended when none of the order's payments used cash. payOrderAmount and originalOrder
 * both query by serialNum, so that field must be set before either runs, and they share the db,
 * parmDictionary and payMethodList fields. Layout scaling records every control's design geometry
 * once and rescales it on each resize.
 */
using DevExpress.XtraEditors;
using PosCommons;
using PosCommons.Model;
using PosCommons.Model.Temp;
using PosCommons.Model.UserModel;
using PosCommons.Module;
using PosCommons.Moudule;
using PosCommons.Moudule.DLL;
using PosCommons.OperateIniFile;
using PosCommons.UI;
using System;
using System.Collections.Generic;
using System.ComponentModel;
using System.Data;
using System.Drawing;
using System.Linq;
using System.Windows.Forms;
using System.Runtime.InteropServices;
using System.Text;
using NLog;
using PosCommons.Model.ProductModel;
using PosCommons.Database;
using PosCommons.Database.BLL;
using PosCommons.Database.DAL;
using PosHelper;
using HslCommunication.ModBus;
using PosCommons.Bean;

namespace payment
{
    /// <summary>
    /// POS--支付界面类
    /// </summary>
    public partial class ReturnsPay : BaseForm
    {
        #region 全局变量声明  

        /// <summary>
        /// Read once when the form is created, from the System section of the ini settings, so
        /// edits to the file while the form is open are not picked up.
        /// </summary>
        private string scaleId = UtilCommons.iniReadValue("System", "scaleId");//计量秤编码
        private string path = Application.StartupPath;//程序启动路径（支付页面导入参数账号、时间、类型；关闭mip；）
        public string wholeOrderPrice = "0";//整单-》支付价格

        private int gridPage1 = 1;
        private int gridPage2 = 1;

        private bool isCancel = false;//是否取消支付
        /// <summary>
        /// When non-empty at the time originalOrder runs, the VIP_MEMBER method is left out of the
        /// refund list. The constructor calls originalOrder while this is still null, so the
        /// exclusion only applies to later calls made after a caller sets it.
        /// </summary>
        public string partyId = null;
        public string ftoken = null;
        public string barCode = null;
        public string assetId = null;
        public string customerId = "";
        public string saleStatusWin = "";
        public string otherPromoShareWin = "";
        public string lblmemberLeftMoneyWin = "";
        public string memberLeftMoney = string.Empty;
        public Dictionary<string, string> preOrderDic = null; //格外数据（取参对象）	
        public string isHy = string.Empty;
        public string isShare = string.Empty;
        public List<SaleItem> itemList = new List<SaleItem>();
        /// <summary>
        /// originalOrder fills this list and returnPayLists with the same PayMethods instances, so
        /// a change to an item through one list shows through the other. Only returnPayList is
        /// bound to gridControl2.
        /// </summary>
        public List<PayMethods> returnPayList = new List<PayMethods>();//可退支付方式
        public List<PayMethods> returnPayLists = new List<PayMethods>();//可退支付方式
        public List<PayItem> payList = new List<PayItem>(); //支付明细
        /// <summary>
        /// Holds whichever query ran last: originalOrder fills it with the order's payment rows and
        /// getWaiMaiPayType replaces it with takeaway method rows, so its contents do not survive
        /// across those calls.
        /// </summary>
        List<PayMethods> payMethodList = new List<PayMethods>();//所有支付方式
        List<PayMethods> takeOutPayMethodList = new List<PayMethods>(); //外卖支付
        List<PayMethodBtn> btnList = new List<PayMethodBtn>();//已选所有支付方式按钮
        List<PayMethodBtn> takeOutBtnList = new List<PayMethodBtn>(); //外卖已选所有支付方式按钮
        public List<PaymentModel> payItems = new List<PaymentModel>(); //支付界面方式和支付信息
        public List<MiyaPaymentModel> miyaPayItems = new List<MiyaPaymentModel>(); //支付界面方式和支付信息
        /// <summary>
        /// These three values are copied from the static login model when the form is created, so a
        /// later login change does not reach a form that is already open. partId falls back to an
        /// empty string when no login id is set.
        /// </summary>
        private string partId = UserLoginModel.USER_LOGIN_ID == null ? "" : UserLoginModel.USER_LOGIN_ID;//PARTY_ID
        private string storeId = UserLoginModel.PRODUCT_STORE_ID;//门店ID
        private string geo_Id = UserLoginModel.GEO_ID;//区域ID
        public string shouldPayAmount;//应付金额
        public string pasueInDate = "";//挂起单序号
        public string payType = null;//小键盘上的支付方式
        public string serialNum = "";
        public string wmbs = "";//外卖标示--未使用
        /// <summary>
        /// Single database helper used by every query on this form.
        /// </summary>
        DataBase db = new DataBase();
        public object obj;//前台窗体传过来的执行参数
        public List<string> payItemListMethod = new List<string>();
        object res;//返回参数
        /// <summary>
        /// Filled by the Return.dll call in the refund constructor and then cast to OutResReturn to
        /// read serialNum.
        /// </summary>
        object reRes;//返回参数
        public string maxMoney = "";//输入金额
        public string paymentId = "";
        public string orderShouldPay;//原订单应付
        public string orderPaid;//原订单实付
        public string orderOriginalAmount;//原订单原价
        public string orderPromoId;//原订单活动ID
        public string orderPromoName;//原订单活动名称
        public string promoAmount;//优惠金额
        public string discountAmount;//折扣金额
        private Logger logger = NLog.LogManager.GetCurrentClassLogger();//日志类
        public List<string> promoList = new List<string>();//记录促销码分摊的金额
        public List<string> promoListAmount = new List<string>();//记录促销码分摊的应付金额
        private int currentItemPage = 1;//当前商品页码
        public string orderPromoIntegral = "0";//原订单活动赠送会员积分

        public bool isReturnAllPoints;//是否全额退回会员
        public string returnPoints;//退回的会员积分
        public string returnPartyId; //退货会员编号
        public string partyIntegral; //会员拥有积分
        public string integralConsumePercent;//积分消费金额比例
        public string integralReturnPercent;
        public string isAllowIntegral; //是否支持积分
        public string integralPayAmount = "0"; //积分抵现金额
        public Dictionary<string, object> memberData = new Dictionary<string, object>(); //会员接口返回数据
        public string memberId = "";//会员身份证号
        public Dictionary<string, object> memberDiscountData = new Dictionary<string, object>(); //会员折扣接口返回数据
        public string language = "";
        public string takeNo = null;
        public string tokenStr;
        public string phoneCrm = string.Empty;
        public decimal giftAmout = 0;
        public string couponType = string.Empty;
        public List<CouponModel> couponList = new List<CouponModel>();
        private decimal? malingAmout = 0;
        private ChangeDialog dialog;
        private string resultCoupon = string.Empty;
        private List<ProductBtn> buttons = null;
        private List<ProductCategory> categoryList = null;
        /// <summary>
        /// Parameter dictionary shared by originalOrder and getWaiMaiPayType. Each clears it before
        /// adding its own keys, and originalOrder's second query reuses the storeId and orderId
        /// already in it.
        /// </summary>
        Dictionary<string, object> parmDictionary = new Dictionary<string, object>();
        private List<SoundButton> cbuttons = new List<SoundButton>();

        private int currentGoodsPage = 1; //商品页面
        private int currentCategoryPage = 1; //分类页面

        //用于暂存外卖订单单号
        public string takeOutId = "";
        /// <summary>
        /// Holds only the date part, that is, midnight of the day the form was created.
        /// </summary>
        public DateTime takeawayDate = System.DateTime.Now.Date;//外卖开始时间
        //封装好的参数
        public string restful = "";
        public decimal change = 0;//需付款
        public List<Object> listPromoMoney = new List<object>(); //记录hp_receipt_promotion_score每笔分摊金额
        public decimal sumMoney = 0; //用于记录首单优惠，最大优惠为订单金额10%
        public string promoRebateStr = "0"; //折扣券/促销券折扣
        public string waimaiTypeStr = ""; //外卖类型
        public string takeType = ""; //外卖
        public string pingJiaStatua = ""; //判断是否写好评，0：未打印，1：已打印
        /// <summary>
        /// The relative path .\pos.ini resolves against the process's current directory, which need
        /// not be Application.StartupPath. The same holds for ipAddress and port below, which are
        /// empty when their keys are missing because an empty default is passed.
        /// </summary>
        string strEvaluatorIP = OperateIniFile.ReadIniData("Evaluator", "evaluatorIP", "", ".\\pos.ini");
        public int promoLineCount = 0;

        #region 读写鸡维通串口相关
        /// <summary>
        /// Stays null until a caller creates a Modbus TCP client for the configured endpoint.
        /// </summary>
        HslCommunication.ModBus.ModbusTcpNet busTcpClient = null;
        List<ZyStoreTasteTempModel> storeTastes = new List<ZyStoreTasteTempModel>();
        private string ipAddress = OperateIniFile.ReadIniData("System", "blankingIp", "", ".\\pos.ini");//读取服务器配置文件下的blanking/IP
        private string port = OperateIniFile.ReadIniData("System", "blankingPort", "", ".\\pos.ini");//服务器配置文件下的blanking/PORT
        #endregion
        private int orderSum = 0;//根据是否有退掉的订单给出不同的单号，-1作pass，0则正常生成，1作为后缀
        //新建订单
        public string tempTxt1 = "|233|TAG[12]";
        public string failLineTag = "|228|TAG[3C]";
        public string failMessage = "";
        #endregion
        //暂存临时单号，判断是否挂单
        public List<String> temporaryList = new List<string>();

        #region 界面控件
        private System.ComponentModel.IContainer components = null;
        private System.Windows.Forms.Panel panel1;
        private System.Windows.Forms.TableLayoutPanel tableLayoutPanel1;
        private System.Windows.Forms.Label label1;
        public System.Windows.Forms.Label label1_change;
        private System.Windows.Forms.Label label10;
        private System.Windows.Forms.Label label7;
        public System.Windows.Forms.Label label4;
        private System.Windows.Forms.Label label2;
        public System.Windows.Forms.Label label_paid;
        public DevExpress.XtraGrid.GridControl gridControl1;
        public DevExpress.XtraGrid.Views.Grid.GridView gridView1;
        private DevExpress.XtraGrid.Columns.GridColumn gridColumn1;
        private DevExpress.XtraGrid.Columns.GridColumn gridColumn2;
        private DevExpress.XtraGrid.Columns.GridColumn gridColumn3;
        private DevExpress.XtraGrid.Columns.GridColumn gridColumn4;
        public System.Windows.Forms.Label label_stillPay;
        private DevExpress.XtraEditors.SimpleButton takeUpBtn;
        public System.Windows.Forms.Panel channelTabPanel;
        private System.Windows.Forms.Label label9;
        private System.Windows.Forms.Label label3;
        private System.Windows.Forms.Label label8;
        private System.Windows.Forms.Label label5;
        /// <summary>
        /// Bound by originalOrder to returnPayList, so each row is one refundable payment method.
        /// </summary>
        public DevExpress.XtraGrid.GridControl gridControl2;
        public DevExpress.XtraGrid.Views.Grid.GridView gridView2;
        private DevExpress.XtraGrid.Columns.GridColumn gridColumn5;
        private DevExpress.XtraGrid.Columns.GridColumn gridColumn6;
        private DevExpress.XtraGrid.Columns.GridColumn gridColumn7;
        private DevExpress.XtraGrid.Columns.GridColumn gridColumn8;
        private DevExpress.XtraEditors.SimpleButton simpleButton_confirm;
        private DevExpress.XtraEditors.SimpleButton simpleButton_return;
        private DevExpress.XtraEditors.SimpleButton simpleButton_DOWN;
        private DevExpress.XtraEditors.SimpleButton simpleButton_UP;
        private DevExpress.XtraEditors.Repository.RepositoryItemButtonEdit repositoryItemButtonEdit1;
        private DevExpress.XtraEditors.Repository.RepositoryItemButtonEdit repositoryItemButtonEdit2;
        /// <summary>
        /// Shows the order's payable amount set by payOrderAmount.
        /// </summary>
        public System.Windows.Forms.Label label6;
        private System.Windows.Forms.Label label11;
        private DevExpress.XtraEditors.Repository.RepositoryItemMemoEdit repositoryItemMemoEdit1;
        #endregion

        /// <summary>
        /// 构造默认方法
        /// </summary>
        public ReturnsPay()
        {
            // x and y take the design-time size before any resize so Pay_Resize can compute scale
            // ratios. setTag has to run after InitializeComponent has created the controls, or
            // there is nothing to record.
            InitializeComponent();
            x = this.Width;
            y = this.Height;
            setTag(this);
        }

        public BaseMainForm m_frm { get; set; }
        /// <summary>
        /// 构造--退货支付
        /// </summary>
        /// <param name="o"></param>
        /// <param name="payType"></param>
        /// <param name="saleOrderIdJK"></param>
        /// <param name="saleStatus"></param>
        /// <param name="otherPromoShare"></param>
        /// <param name="lblmemberLeftMoney"></param>
        public ReturnsPay(object o, string payType, string saleOrderIdJK, string saleStatus, string otherPromoShare, string lblmemberLeftMoney)
        {
            InitializeComponent();
            x = this.Width;
            y = this.Height;
            // The three status strings are kept on the form as given. The constructor does not
            // read them again.
            saleStatusWin = saleStatus;
            otherPromoShareWin = otherPromoShare;
            lblmemberLeftMoneyWin = lblmemberLeftMoney;
            setTag(this);

            // The caller's parameter object is passed unchanged to the return module below.
            this.obj = o;
            DataBase c = new DataBase();

            // A null or empty payType leaves the field null and label1 showing its designer text.
            if (payType != null && payType != "")
            {
                this.payType = payType;
                label1.Text = payType;
            }
            // Asks the external return module for the return parameters. If the result is not an
            // OutResReturn, the cast on the next line throws. If it is null, reading serialNum
            // throws. In both cases the form is not constructed.
            DllInvoke.Invoke("Return.dll", "Return.Run", "getReturnGoodsParam", new object[] { this.obj }, out this.reRes);
            this.serialNum = ((OutResReturn)this.reRes).serialNum;
            takeType = getPaymentMethodTypeId();
            //一些基础参数的获取
            List<DllConstantModel> allowIntegralList = new List<DllConstantModel>();
            // Reads the store's IS_ALLOW_INTEGRAL setting. Only the first returned entry is used,
            // and with no entries isAllowIntegral stays null.
            DbBLL.DllControl(UserLoginModel.PRODUCT_STORE_ID, "IS_ALLOW_INTEGRAL", ref allowIntegralList);
            if (allowIntegralList != null && allowIntegralList.Count > 0)
            {
                isAllowIntegral = allowIntegralList[0].CONSTANT_VALUE;
            }
            // The two calls below both query by serialNum, so they must stay after it has been
            // read from the return module.
            label8.Text = "订单：" + serialNum;
            //显示应付
            payOrderAmount();
            //用于记载原支付方式
            originalOrder();
        }


        /// <summary>
        /// Looks up SHOULD_AMOUNT in the PAYMENT table for the order. When the order has several
        /// payment rows, only the first returned row's amount is shown. With no rows, label6 keeps
        /// its previous text.
        /// </summary>
        public void payOrderAmount()
        {
            Dictionary<string, object> parmDic = new Dictionary<string, object>();
            parmDic.Add("orderId", serialNum);
            string sql = "SELECT SHOULD_AMOUNT FROM PAYMENT WHERE ORDER_ID=@orderId";
            List<PayItem> payItemsSale = db.getModelList<PayItem>(sql, parmDic);
            PayItem payItem = payItemsSale.FirstOrDefault();
            if (payItem != null)
            {
                label6.Text = payItem.shouldAmount.ToString();
            }
        }

        /// <summary>
        /// 得到原订单支付方式
        /// </summary>
        public void originalOrder()
        {
            // Works in three steps. It loads the original payments joined to their method types
            // and this store's enabled settings. It then loads the totals already refunded per
            // method for the order. Finally it computes what each method can still take back.
            try
            {
                //清空所有
                returnPayList.Clear();
                // Both lists are cleared so that repeated calls do not add duplicate rows.
                returnPayLists.Clear();
                parmDictionary.Clear();
                parmDictionary.Add("storeId", storeId);
                parmDictionary.Add("orderId", serialNum);
                string sqlQ = "";
                //放弃原支付方式金额，直接查找所有支付方式
                sqlQ = "SELECT p.ORDER_ID,p.MAX_AMOUNT,p.EXT_PAYMENT_ID,p.SYS_TRANSACTION_ID,pmt.PAYMENT_METHOD_TYPE_ID,pmt.DESCRIPTION,pmt.DEFAULT_GL_ACCOUNT_ID ,pmt.MNEMONIC_CODE,pmt.SEQNUM,pmt.IS_CHANGE,pmt.MARK,psps.PREFERENTIAL_RANGE\r\n                                FROM PAYMENT p,PAYMENT_METHOD_TYPE pmt,PRODUCT_STORE_PAYMENT_SETTING psps WHERE psps.PRODUCT_STORE_ID =@storeId  AND p.PAYMENT_METHOD_TYPE_ID=pmt.PAYMENT_METHOD_TYPE_ID \r\n                                and p.ORDER_ID=@orderId AND pmt.PAYMENT_METHOD_TYPE_ID = psps.PAYMENT_METHOD_TYPE_ID ";
                if (!string.IsNullOrEmpty(partyId))//有会员的情况下，VIP支付方式不显示
                {
                    sqlQ += " AND PMT.PAYMENT_METHOD_TYPE_ID != 'VIP_MEMBER'";
                }
                sqlQ += " ORDER BY 	PMT.DEFAULT_GL_ACCOUNT_ID,PMT.SEQNUM  ";
                payMethodList = db.getModelList<PayMethods>(sqlQ, parmDictionary);
                Dictionary<string, object> parmDic = new Dictionary<string, object>();
                // Sums earlier refunds per method and account across every return document of this
                // order. It runs with parmDictionary, which still holds storeId and orderId from
                // the first query.
                string sqlRnt = "SELECT sum(r.AMOUNT) AS RETURN_AMOUNT,r.STYLE AS PAYMENT_METHOD_TYPE_ID,r.EXT_PAYMENT_ID,pmt.DESCRIPTION FROM RETURN_ORDER_HEAD h LEFT JOIN REFUND_ORDER r ON h.DOC_ID=r.DOC_ID left JOIN PAYMENT_METHOD_TYPE pmt ON r.STYLE=pmt.PAYMENT_METHOD_TYPE_ID  WHERE h.ORDER_ID=@orderId  GROUP BY r.STYLE,pmt.DESCRIPTION,r.EXT_PAYMENT_ID";
                List<PayMethods> returnPayMethodsList = db.getModelList<PayMethods>(sqlRnt, parmDictionary);
                //重组订单支付方式
                for (int i = 0; i < payMethodList.Count; i++)
                {
                    PayMethods payMethods = new PayMethods();
                    payMethods.paymentMethodTypeId = payMethodList[i].paymentMethodTypeId.ToString();
                    // A missing account becomes an empty string, so both the match against
                    // refunded rows and the descriptionExt choice below treat it as no account.
                    payMethods.extPaymentId = string.IsNullOrEmpty(payMethodList[i].extPaymentId) ? "" : payMethodList[i].extPaymentId.ToString();//帐号
                    payMethods.description = payMethodList[i].description.ToString();
                    if (payMethods.extPaymentId != "")
                    {
                        // With an account, the grid cell shows the method name with the account on
                        // a second line.
                        payMethods.descriptionExt = payMethodList[i].description.ToString() + Environment.NewLine + payMethods.extPaymentId;
                    }
                    else
                    {
                        payMethods.descriptionExt = payMethodList[i].description.ToString();
                    }
                    payMethods.otherName = payMethodList[i].otherName;
                    payMethods.mnemonicCode = payMethodList[i].mnemonicCode;
                    // maxAmount keeps the amount originally paid with this method. Only
                    // returnAmount is reduced by earlier refunds.
                    payMethods.maxAmount = Convert.ToDecimal(payMethodList[i].maxAmount.ToString());//给定数值，不会改变的
                    //给定退货方式金额
                    if (payMethodList[i].paymentMethodTypeId.ToString() == "CASH")
                    {
                        // Cash is offered for its full originally paid amount. Earlier refunds are
                        // not subtracted for this method, and a cash row is never skipped.
                        payMethods.returnAmount = Convert.ToDecimal(payMethodList[i].maxAmount.ToString());//给定数值，不会改变的
                    }
                    else
                    {
                        if (returnPayMethodsList.Count > 0)
                        {
                            // A previous refund counts only when both the method type and the
                            // account match. Example: a card paid 50.00 with 20.00 already
                            // refunded gives returnAmount 30.00. If 50.00 was already refunded,
                            // the result is 0 and the row is dropped.
                            PayMethods PayMethods = returnPayMethodsList.Where(s => s.paymentMethodTypeId == payMethods.paymentMethodTypeId && s.extPaymentId == payMethods.extPaymentId).FirstOrDefault();
                            if (PayMethods != null)
                            {
                                //减去退货支付方式金额
                                payMethods.returnAmount = Convert.ToDecimal(payMethodList[i].maxAmount.ToString()) - Convert.ToDecimal(PayMethods.returnAmount.ToString());
                                //只能退小于等于订单支付的方式，不存在的订单支付方式则无法退款（0为刚好退完）
                                if (payMethods.returnAmount == 0)
                                {
                                    // continue skips adding the row, so a method whose refundable
                                    // amount is exactly zero does not appear in the grid. Any
                                    // other result, including a negative one, is still listed.
                                    continue;
                                }
                            }
                            else
                            {
                                // There is no earlier refund for this method and account, so the
                                // whole paid amount can be refunded.
                                payMethods.returnAmount = Convert.ToDecimal(payMethodList[i].maxAmount.ToString());
                            }
                        }
                        else
                        {
                            payMethods.returnAmount = Convert.ToDecimal(payMethodList[i].maxAmount.ToString());//给定退货金额
                        }
                    }

                    payMethods.seqNum = payMethodList[i].seqNum;
                    payMethods.isChange = payMethodList[i].isChange;
                    payMethods.mark = payMethodList[i].mark;
                    payMethods.preferentialRange = payMethodList[i].preferentialRange;
                    payMethods.incomeRule = payMethodList[i].incomeRule;
                    // Copies the original payment's transaction id onto the refund row.
                    payMethods.sysTransactionId = payMethodList[i].sysTransactionId;//传回原支付流水号
                    // This is a 1-based position in the list as it is built, so indexes stay
                    // consecutive even when fully refunded rows were skipped.
                    payMethods.payTypeIndex = returnPayList.Count + 1;
                    returnPayList.Add(payMethods);
                    returnPayLists.Add(payMethods);
                }
                //判断是否有现金，没有则添加
                if (payMethodList.Count > 0)
                {
                    // Checks the raw payment rows. A cash entry is appended only when none of them
                    // used CASH, and nothing is added when the order has no payment rows at all.
                    PayMethods payMethods = payMethodList.Where(s => s.paymentMethodTypeId == "CASH").FirstOrDefault();
                    if (payMethods == null)
                    {
                        Dictionary<string, object> parmDicCash = new Dictionary<string, object>();
                        string sqlCash = "SELECT * FROM PAYMENT_METHOD_TYPE WHERE PAYMENT_METHOD_TYPE_ID='CASH'";
                        // The query has no parameters. The first CASH method type row returned, if
                        // any, becomes the appended entry.
                        List<PayMethods> payMethodsCash = db.getModelList<PayMethods>(sqlCash, parmDicCash);
                        PayMethods payMethodCash = payMethodsCash.FirstOrDefault();
                        if (payMethodCash != null)
                        {
                            PayMethods payMethodsAdd = new PayMethods();
                            payMethodsAdd.paymentMethodTypeId = payMethodCash.paymentMethodTypeId;
                            payMethodsAdd.description = payMethodCash.description;
                            payMethodsAdd.otherName = payMethodCash.otherName;
                            payMethodsAdd.mnemonicCode = payMethodCash.mnemonicCode;
                            payMethodsAdd.seqNum = payMethodCash.seqNum;
                            // The appended cash entry starts with zero for both amounts, so it is
                            // listed with nothing refundable.
                            payMethodsAdd.maxAmount = 0;
                            payMethodsAdd.returnAmount = 0;
                            payMethodsAdd.isChange = payMethodCash.isChange;
                            payMethodsAdd.mark = payMethodCash.mark;
                            payMethodsAdd.preferentialRange = payMethodCash.preferentialRange;
                            payMethodsAdd.incomeRule = payMethodCash.incomeRule;
                            payMethodsAdd.payTypeIndex = returnPayList.Count + 1;
                            payMethodsAdd.extPaymentId = "";
                            payMethodsAdd.descriptionExt = payMethodCash.description;

                            returnPayList.Add(payMethodsAdd);
                            returnPayLists.Add(payMethodsAdd);
                        }
                    }
                }
                // Binds the grid to the returnPayList object itself.
                gridControl2.DataSource = returnPayList;
            }
            catch (Exception ex)
            {
                // Any failure leaves both lists in whatever partial state they had reached and
                // shows a message instead of letting the exception leave the method.
                logger.Error("原订单支付方式查询:" + ex.Message + "获取导致当前异常的示例：" + ex.InnerException);
                TipsDialog.show("提示信息", "加载原订单支付按钮事件异常，请联系管理员！");
                TipsDialog.second = 3;
                TipsDialog.dialog.timer1.Enabled = true;
            }
        }

        #region 布局设置
        /// <summary>
        /// Design-time width and height, set in both constructors. Pay_Resize divides the current
        /// size by them.
        /// </summary>
        private float x, y = 0;
        /// <summary>
        /// 设置字体大小自适应
        /// </summary>
        /// <param name="cons"></param>
        private void setTag(Control cons)
        {
            // Stores each control's width, height, left, top and font size in its Tag as a
            // semicolon-separated string, and recurses into child controls. Any Tag value set
            // earlier is overwritten.
            foreach (Control con in cons.Controls)
            {
                con.Tag = con.Width + ";" + con.Height + ";" + con.Left + ";" + con.Top + ";" + con.Font.Size;
                if (con.Controls.Count > 0)
                    setTag(con);
            }
        }
        /// <summary>
        /// 根据分辨率改变字体
        /// </summary>
        /// <param name="newx"></param>
        /// <param name="newy"></param>
        /// <param name="cons"></param>
        private void setControls(float newx, float newy, Control cons)
        {
            try
            {
                foreach (Control con in cons.Controls)
                {
                    // Controls with no recorded Tag, such as those added after setTag ran, keep
                    // their size, and their children are not visited.
                    if (con.Tag != null)
                    {
                        // The Tag fields come in setTag's order: width;height;left;top;font size.
                        // Example: with newx 1.25 and newy 1.2, a control tagged 100;40;8;16;12
                        // becomes 125 wide, 48 high, left 10, top 19 (19.2 rounded) and font 14.4.
                        string[] mytag = con.Tag.ToString().Split(';');
                        con.Width = Convert.ToInt32(Convert.ToSingle(mytag[0]) * newx);
                        con.Height = Convert.ToInt32(Convert.ToSingle(mytag[1]) * newy);
                        con.Left = Convert.ToInt32(Convert.ToSingle(mytag[2]) * newx);
                        con.Top = Convert.ToInt32(Convert.ToSingle(mytag[3]) * newy);
                        // Font size follows the vertical ratio only, so stretching the form only
                        // in width leaves text size unchanged.
                        float fontsize = Convert.ToSingle(mytag[4]) * newy;
                        con.Font = new Font(con.Font.Name, fontsize, con.Font.Style, con.Font.Unit);
                        if (con.Controls.Count > 0) setControls(newx, newy, con);
                    }
                }
            }
            catch(Exception ex) {
                // The try wraps the whole loop, so a Tag that cannot be parsed stops scaling of
                // the remaining controls in that container. Nested containers have their own try
                // through the recursive call.
                logger.Error("setControls:" + ex.Message + "获取导致当前异常的示例：" + ex.InnerException);
            }
        }
        // ReSharper disable once InconsistentNaming
        private void Pay_Resize(object sender, EventArgs e)
        {
            // Each ratio is the current size over the design size. Example: a 1024×768 design
            // resized to 1280×960 gives 1.25 on both axes.
            float newx = (this.Width) / x;
            float newy = this.Height / y;
            setControls(newx, newy, this);
        }
        #endregion

        /// <summary>
        /// 取得外卖支付方式
        /// </summary>
        /// <param name="waimaiType"></param>
        /// <returns></returns>
        string getWaiMaiPayType(string waimaiType)
        {
            try
            {
                // Looks up one method by id among this store's enabled methods that have a
                // sequence number and a matching parameter-content row for their account code. The
                // result replaces the shared payMethodList.
                parmDictionary.Clear();
                parmDictionary.Add("storeId", storeId);
                parmDictionary.Add("waimaiType", waimaiType);
                string sql = @"SELECT PMT.PAYMENT_METHOD_TYPE_ID,PMT.DESCRIPTION,PMT.DEFAULT_GL_ACCOUNT_ID ,zpc.FX_NAME,
                PMT.SEQNUM,PMT.IS_CHANGE,PMT.MARK,PSPS.PREFERENTIAL_RANGE FROM PAYMENT_METHOD_TYPE
                PMT, PRODUCT_STORE_PAYMENT_SETTING PSPS,ZDEV_PARAM_CONTENT zpc WHERE PSPS.PRODUCT_STORE_ID = @storeId   
                and zpc.FX_CODE = PMT.DEFAULT_GL_ACCOUNT_ID and zpc.FL_CODE = '1010'  AND PMT.SEQNUM IS NOT NULL
                AND PMT.PAYMENT_METHOD_TYPE_ID = PSPS.PAYMENT_METHOD_TYPE_ID   AND PMT.PAYMENT_METHOD_TYPE_ID=@waimaiType ";

                sql = sql + " ORDER BY 	PMT.DEFAULT_GL_ACCOUNT_ID,PMT.SEQNUM  ";
                payMethodList = db.getModelList<PayMethods>(sql, parmDictionary);
                // Cleared after the query so the next user of the shared dictionary starts empty.
                parmDictionary.Clear();
                if (payMethodList.Count > 0)
                {
                    // When a row is found, the returned id equals waimaiType. With no row, or on
                    // an error, the previous waimaiTypeStr (initially empty) is returned
                    // unchanged.
                    waimaiTypeStr = payMethodList[0].paymentMethodTypeId;//取第一个
                }
            }
            catch (Exception ex)
            {
                logger.Error("Pay getWaiMaiPayType:" + ex.Message + "获取导致当前异常的示例：" + ex.InnerException);
            }
            return waimaiTypeStr;
        }

        /// <summary>
        /// 计算实付/应收款金额
        /// </summary>
        public void pay(double paidMoney, double shouldPay)
        {
            try
            {
                // Example: shouldPay 100 and paidMoney 80 show 20.00 still to pay and 0.00 change.
                // paidMoney 120 shows 0.00 to pay and 20.00 change. Equal amounts take the else
                // branch and show 0.00 for both.
                if (shouldPay > paidMoney)//应收款 大于 实付款
                {
                    label_stillPay.Text = (shouldPay - paidMoney).ToString("F2");
                    label1_change.Text = "0.00";
                }
                else
                {
                    label1_change.Text = (paidMoney - shouldPay).ToString("F2");
                    label_stillPay.Text = "0.00";
                }
            }
            catch (Exception ex)
            {
                logger.Error("Pay pay:" + ex.Message + "获取导致当前异常的示例：" + ex.InnerException);
                TipsDialog.show("提示信息", "更新找零和仍需支付金额失败，请再试一次！");
                TipsDialog.second = 3;
                TipsDialog.dialog.timer1.Enabled = true;
            }
        }
        #region DLL调用
        /// <summary>
        /// 外部带头钱箱（类方法调用dll函数--暂时没用）
        /// </summary>
        /// <returns></returns>
        [DllImport("pos_ad_dll.dll")]
        public static extern int OpenCashDrawerEx();
        /// <summary>
        /// The StringBuilder receives the native output, and the marshaller passes a buffer of its
        /// capacity, so the capacity must be large enough before the call.
        /// </summary>
        [DllImport("APay.dll")]
        public static extern int PayTrans(string charIn, StringBuilder charOut);
        /// <summary>
        /// Declares the Win32 function that sets a process's minimum and maximum working set sizes
        /// by process handle.
        /// </summary>
        [DllImport("kernel32.dll")]
        private static extern bool SetProcessWorkingSetSize(IntPtr process, int minSize, int maxSize);
        #endregion
    }
}
