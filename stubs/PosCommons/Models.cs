// Stand-in for the POS host's model classes (PosCommons.Model.*, PosCommons.Card): the rows and
// requests the payment plug-in fills and reads, with the properties it uses.
using System;
using System.Collections.Generic;

namespace PosCommons.Model
{
    public class ReturnBaseModel
    {
        public string flag { get; set; }
        public string msg { get; set; }
    }
}

namespace PosCommons.Model.ProductModel
{
    public class SaleItem
    {
        public string actualAmount { get; set; }
        public string attrName1 { get; set; }
        public string attrName2 { get; set; }
        public string attrName3 { get; set; }
        public string attrName4 { get; set; }
        public string attrName5 { get; set; }
        public string attrName6 { get; set; }
        public string attrName7 { get; set; }
        public string discountAmount { get; set; }
        public string formulaType { get; set; }
        public string isGift { get; set; }
        public string isMain { get; set; }
        public string itemPromoIntegral { get; set; }
        public decimal malingAmount { get; set; }
        public string oprId { get; set; }
        public string productId { get; set; }
        public string productName { get; set; }
        public string productTypeId { get; set; }
        public string promoPlan { get; set; }
        public string promoPlanId { get; set; }
        public string promoSharing { get; set; }
        public string proTare { get; set; }
        public string qrcodeCode { get; set; }
        public decimal realPay { get; set; }
        public decimal saleAmount { get; set; }
        public string saleItemIndex { get; set; }
        public decimal saleNum { get; set; }
        public string saleUnit { get; set; }
        public decimal shouldPay { get; set; }
        public string singerRemarks { get; set; }
        public decimal unitPrice { get; set; }
    }

    public class PayItem
    {
        public string cerOrderId { get; set; }
        public string certificateId { get; set; }
        public decimal changeAmount { get; set; }
        public string couponAmount { get; set; }
        public string couponNum { get; set; }
        public DateTime createdStamp { get; set; }
        public string extPaymentId { get; set; }
        public string isChange { get; set; }
        public bool isSuccess { get; set; }
        public decimal maxAmount { get; set; }
        public string memberCard { get; set; }
        public string otherName { get; set; }
        public int payItemIndex { get; set; }
        public string paymentId { get; set; }
        public string payMethod { get; set; }
        public string payMethodTypeId { get; set; }
        public string payNote { get; set; }
        public string platform_type { get; set; }
        public string platformType { get; set; }
        public string remarks { get; set; }
        public decimal shouldAmount { get; set; }
        public string statusId { get; set; }
        public string sysTransactionId { get; set; }
        public string userLoginId { get; set; }
    }

    public class PayMethods
    {
        public string defaultGlAccountId { get; set; }
        public string description { get; set; }
        public string descriptionExt { get; set; }
        public string extPaymentId { get; set; }
        public string incomeRule { get; set; }
        public string isChange { get; set; }
        public string mark { get; set; }
        public decimal maxAmount { get; set; }
        public string mnemonicCode { get; set; }
        public string otherName { get; set; }
        public string paymentMethodTypeId { get; set; }
        public int payTypeIndex { get; set; }
        public decimal? preferentialRange { get; set; }
        public decimal returnAmount { get; set; }
        public string seqNum { get; set; }
        public string sysTransactionId { get; set; }
    }

    public class PaymentModel
    {
        public string CER_ORDER_ID { get; set; }
        public string CERTIFICATE_ID { get; set; }
        public decimal CHANGE_AMOUNT { get; set; }
        public decimal COUPON_AMOUNT { get; set; }
        public decimal COUPON_NUM { get; set; }
        public DateTime CREATED_STAMP { get; set; }
        public string EXT_PAYMENT_ID { get; set; }
        public DateTime LAST_UPDATED_STAMP { get; set; }
        public decimal MAX_AMOUNT { get; set; }
        public string ORDER_ID { get; set; }
        public string PAY_NOTE { get; set; }
        public string PAYMENT_ID { get; set; }
        public string PAYMENT_METHOD_TYPE_ID { get; set; }
        public string PLATFORM_TYPE { get; set; }
        public DateTime POSTING_DATE { get; set; }
        public string PRODUCT_STORE_ID { get; set; }
        public decimal SHOULD_AMOUNT { get; set; }
        public string STATUS_ID { get; set; }
        public string SYS_TRANSACTION_ID { get; set; }
        public string USER_LOGIN_ID { get; set; }
    }

    public class MiyaPaymentModel
    {
        public decimal ACTUAL_AMOUNT { get; set; }
        public decimal ALIPY_OR_OTHER_DISCOUNT_AMOUNT { get; set; }
        public string DESCRIPTION { get; set; }
        public decimal DISCOUNT_AMOUNT { get; set; }
        public decimal ORIGINAL_AMOUNT { get; set; }
        public string PAYMENT_ID { get; set; }
        public DateTime PAYMENT_TIME { get; set; }
        public string PAYTY_ID { get; set; }
        public string PLATFORM_TYPE { get; set; }
        public DateTime POSTING_DATE { get; set; }
        public string PRODUCT_STORE_ID { get; set; }
        public string QR_CODE_CONTENT { get; set; }
        public string QR_CODE_IMAGE_URL { get; set; }
        public string QR_CODE_SIMALL_IMAGE_URL { get; set; }
        public decimal REFUND_AMOUNT { get; set; }
        public string STATUS { get; set; }
        public string SYS_TRANSACTION_ID { get; set; }
        public string USER_LOGIN_ID { get; set; }
    }

    public class ProductComponent
    {
        public string productId { get; set; }
        public string productIdTo { get; set; }
        public string QUANTITY { get; set; }
    }

    public class ProductCategory
    {
        public string categoryName { get; set; }
    }

    public class CouponModel
    {
        public int available { get; set; }
        public string couponCode { get; set; }
        public string couponFlAmount { get; set; }
        public decimal couponInterests { get; set; }
        public string couponName { get; set; }
        public int type { get; set; }
        public string validTimeEnd { get; set; }
    }

    public class DeliveryHeaderModel
    {
        public decimal AMOUNT { get; set; }
        public string BASE_ENTRY { get; set; }
        public DateTime CREATED_STAMP { get; set; }
        public string DOC_ID { get; set; }
        public string DOC_STATUS { get; set; }
        public string MOVEMENT_TYPE_ID { get; set; }
        public string PARTY_ID { get; set; }
        public string PARTY_ID_TO { get; set; }
        public string PRODUCT_STORE_ID { get; set; }
        public string PRODUCT_STORE_ID_TO { get; set; }
        public string SCALE_ID { get; set; }
        public string STATUS { get; set; }
        public string UPDATE_USER_ID { get; set; }
        public DateTime UPDATED_STAMP { get; set; }
        public string USER_ID { get; set; }
    }

    public class DeliveryItemModel
    {
        public string BASE_ENTRY { get; set; }
        public int BASE_LINE_NO { get; set; }
        public DateTime CREATED_STAMP { get; set; }
        public string DOC_ID { get; set; }
        public int LINE_NO { get; set; }
        public decimal MINOR_QUANTITY { get; set; }
        public string MINOR_UNIT { get; set; }
        public decimal PRICE { get; set; }
        public string PRIMARY_UNIT { get; set; }
        public string PRODUCT_ID { get; set; }
        public decimal QUANTITY { get; set; }
        public decimal RETURN_QUANTITY { get; set; }
        public string RETURN_STATUS_ID { get; set; }
        public DateTime UPDATED_STAMP { get; set; }
    }

    public class DllConstantModel
    {
        public string CONSTANT_VALUE { get; set; }
    }

    public class InventoryTransferModel
    {
        public string BASE_ENTRY { get; set; }
        public string BATCH_ID { get; set; }
        public string CORPORATION_ID { get; set; }
        public DateTime CREATED_STAMP { get; set; }
        public string FACILITY_ID { get; set; }
        public string INVENTORY_TRANSFER_ID { get; set; }
        public string INVENTORY_TRANSFER_TYPE_ID { get; set; }
        public string MOVEMENT_TYPE_ID { get; set; }
        public decimal ONHAND { get; set; }
        public string PRODUCT_ID { get; set; }
        public string PRODUCT_STORE_ID { get; set; }
        public decimal PROMISE { get; set; }
        public string UPDATE_USER_ID { get; set; }
        public DateTime UPDATED_STAMP { get; set; }
    }

    public class OrderDiscout
    {
        public string BAR_CODES { get; set; }
        public string BASE_ENTRY { get; set; }
        public DateTime CREATED_STAMP { get; set; }
        public DateTime CREATED_TX_STAMP { get; set; }
        public string DOC_ID { get; set; }
        public string EXT_NO { get; set; }
        public string IS_SYNC { get; set; }
        public DateTime LAST_UPDATED_STAMP { get; set; }
        public DateTime LAST_UPDATED_TX_STAMP { get; set; }
        public string LINE_NO { get; set; }
        public string LINE_NO_BASE_ENTRY { get; set; }
        public DateTime POSTING_DATE { get; set; }
        public string PRODUCT_ID { get; set; }
        public string PRODUCT_NAME { get; set; }
        public string PRODUCT_PROMO_ID { get; set; }
        public decimal? PROMO_AMOUNT { get; set; }
        public string PROMO_TYPE { get; set; }
        public string SERIAL_NO { get; set; }
        public string STORE_ID { get; set; }
        public string UDP1 { get; set; }
        public string UDP2 { get; set; }
        public string UDP3 { get; set; }
        public string UDP4 { get; set; }
    }

    public class OrderHeaderModel
    {
        public string ATTR_NAME1 { get; set; }
        public string ATTR_NAME2 { get; set; }
        public string ATTR_NAME5 { get; set; }
        public string ATTR_NAME6 { get; set; }
        public string ATTR_NAME7 { get; set; }
        public string ATTR_NAME9 { get; set; }
        public string CREATED_BY { get; set; }
        public DateTime CREATED_STAMP { get; set; }
        public decimal DISPLAY_PRICE { get; set; }
        public string EXTERNAL_ID { get; set; }
        public decimal GRAND_TOTAL { get; set; }
        public string IS_PEELING { get; set; }
        public DateTime LAST_UPDATED_STAMP { get; set; }
        public decimal MALING_AMOUNT { get; set; }
        public string MOVEMENT_TYPE_ID { get; set; }
        public string ORDER_ID { get; set; }
        public string ORDER_INTEGRAL { get; set; }
        public string PARTY_ID { get; set; }
        public string PAUSE_IN_DATE { get; set; }
        public string POS_NO { get; set; }
        public DateTime POSTING_DATE { get; set; }
        public string PRINT_NUM { get; set; }
        public string PRODUCT_PROMO_ID { get; set; }
        public string PRODUCT_STORE_ID { get; set; }
        public string RETURN_APPLY_STATUS { get; set; }
        public string RETURN_STATUS { get; set; }
        public decimal SALE_AMOUNT { get; set; }
        public string SALES_CHANNEL_ENUM_ID { get; set; }
        public string SERIAL_NO { get; set; }
        public string STATUS_ID { get; set; }
        public DateTime TAKEAWAY_DATE { get; set; }
        public string WAREHOUSE_STATUS { get; set; }
    }

    public class OrderItem
    {
        public string quantity { get; set; }
        public decimal? returnQuantity { get; set; }
    }

    public class OrderItemModel
    {
        public decimal? ATTR_NAME1 { get; set; }
        public string ATTR_NAME2 { get; set; }
        public string ATTR_NAME3 { get; set; }
        public string ATTR_NAME4 { get; set; }
        public string ATTR_NAME5 { get; set; }
        public string ATTR_NAME6 { get; set; }
        public string ATTR_NAME7 { get; set; }
        public decimal? BASE_PRICE { get; set; }
        public string BATCH_ID { get; set; }
        public decimal DISCOUNT_AMOUNT { get; set; }
        public decimal DISPLAY_PRICE { get; set; }
        public string EXTERNAL_ID { get; set; }
        public string FACILITY_ID { get; set; }
        public string IS_GIFT { get; set; }
        public string IS_MAIN { get; set; }
        public string ITEM_INTEGRAL { get; set; }
        public string MINOR_QUANTITY { get; set; }
        public string ORDER_ID { get; set; }
        public string ORDER_ITEM_SEQ_ID { get; set; }
        public decimal ORIGINAL_AMOUNT { get; set; }
        public DateTime POSTING_DATE { get; set; }
        public string PRODUCT_ID { get; set; }
        public string PRODUCT_NAME { get; set; }
        public string PRODUCT_STORE_ID { get; set; }
        public decimal PRODUCT_UNIT_PRICE { get; set; }
        public string PROMO_ID { get; set; }
        public string QUANTITY { get; set; }
        public decimal SALE_AMOUNT { get; set; }
        public decimal? UNIT_PRICE { get; set; }
    }

    public class ReserveOrderHeaderModel
    {
        public DateTime DOC_DATE { get; set; }
        public string DOC_ID { get; set; }
        public int DOC_STATUS { get; set; }
        public int IS_SYNC { get; set; }
        public string PICKUP_CODE { get; set; }
        public string PICKUP_NAME { get; set; }
        public string PICKUP_PHONE { get; set; }
        public DateTime? PLAN_PICKUP_DATE { get; set; }
        public DateTime POSTING_DATE { get; set; }
        public int STATUS { get; set; }
        public string STORE_ID { get; set; }
        public string YD_TYPE { get; set; }
    }

    public class RefundOrderModel
    {
        public decimal AMOUNT { get; set; }
        public DateTime CREATED_STAMP { get; set; }
        public string DOC_ID { get; set; }
        public string EXT_PAYMENT_ID { get; set; }
        public string IS_SYNC { get; set; }
        public DateTime LAST_UPDATED_STAMP { get; set; }
        public string LINE_NO { get; set; }
        public string PAY_NOTE { get; set; }
        public string PAYMENT_ID { get; set; }
        public string PLATFORM_TYPE { get; set; }
        public DateTime POSTING_DATE { get; set; }
        public string PRODUCT_STORE_ID { get; set; }
        public string REFUND_STATUS { get; set; }
        public string STYLE { get; set; }
        public string SYS_TRANSACTION_ID { get; set; }
        public string USER_LOGIN_ID { get; set; }
    }

    public class ProductStore
    {
        public string IS_ORDER_EVALUATE { get; set; }
        public string MONIT_EQUIPMENT { get; set; }
    }

    public class SystemParam
    {
        public string PARAM_VALUE { get; set; }
        public string REGEXP_STR { get; set; }
    }
}

namespace PosCommons.Model.ReceiveModel
{
    public class ReceiveHeaderModel
    {
        public decimal AMOUNT { get; set; }
        public string BASE_ENTRY { get; set; }
        public DateTime CREATED_STAMP { get; set; }
        public string DOC_ID { get; set; }
        public string DOC_STATUS { get; set; }
        public string EXT_DOC_NO { get; set; }
        public string EXT_SYSTEM_NO { get; set; }
        public string IS_SYNC { get; set; }
        public string MEMO { get; set; }
        public string MOVEMENT_TYPE_ID { get; set; }
        public string PARTY_ID { get; set; }
        public string PARTY_ID_FROM { get; set; }
        public DateTime POSTING_DATE { get; set; }
        public int PRINT_NUM { get; set; }
        public string PRODUCT_STORE_ID { get; set; }
        public string PRODUCT_STORE_ID_FROM { get; set; }
        public string STATUS { get; set; }
        public string UPDATE_USER_ID { get; set; }
        public DateTime UPDATED_STAMP { get; set; }
        public string USER_ID { get; set; }
    }

    public class ReceiveItemModel
    {
        public string BASE_ENTRY { get; set; }
        public decimal BASE_LINE_NO { get; set; }
        public string BATCH_ID { get; set; }
        public string BOX_ID { get; set; }
        public DateTime CREATED_STAMP { get; set; }
        public string DOC_ID { get; set; }
        public string FACILITY_ID { get; set; }
        public string FACILITY_ID_FROM { get; set; }
        public string IS_SYNC { get; set; }
        public decimal LINE_NO { get; set; }
        public string MEMO { get; set; }
        public decimal MINOR_QUANTITY { get; set; }
        public string MINOR_UNIT { get; set; }
        public decimal PRICE { get; set; }
        public string PRIMARY_UNIT { get; set; }
        public string PRODUCT_ID { get; set; }
        public decimal QUANTITY { get; set; }
        public DateTime UPDATED_STAMP { get; set; }
    }
}

namespace PosCommons.Model.ReturnModel
{
    public class ReturnItem
    {
        public string ID { get; set; }
        public string memberPoint { get; set; }
        public string orderLineNo { get; set; }
        public string price { get; set; }
        public string productId { get; set; }
        public string productName { get; set; }
        public string proTare { get; set; }
        public string qrcodeCode { get; set; }
        public string realPay { get; set; }
        public string returnReason { get; set; }
        public string saleNum { get; set; }
        public string typeId { get; set; }
        public string unit { get; set; }
    }

    /// <summary>A return's line discount: the columns of the sale's OrderDiscout.</summary>
    public class ReturnOrderDiscout : PosCommons.Model.ProductModel.OrderDiscout
    {
    }

    public class ReturnOrderHeadModel
    {
        public string APPROVAL_USER_ID { get; set; }
        public DateTime CREATED_STAMP { get; set; }
        public string DOC_ID { get; set; }
        public string DOC_STATUS { get; set; }
        public string EXTERNAL_ID { get; set; }
        public string IS_SYNC { get; set; }
        public DateTime LAST_UPDATED_STAMP { get; set; }
        public decimal MALING_AMOUNT { get; set; }
        public decimal MEMBER_POINT_AMOUNT { get; set; }
        public string MEMO { get; set; }
        public string ORDER_ID { get; set; }
        public string PARTY_ID { get; set; }
        public DateTime POSTING_DATE { get; set; }
        public string PRINT_NUM { get; set; }
        public string PRODUCT_PROMO_ID { get; set; }
        public string PRODUCT_STORE_ID { get; set; }
        public decimal RETURN_AMOUNT { get; set; }
        public string RETURN_STATUS { get; set; }
        public decimal SALE_AMOUNT { get; set; }
        public DateTime TAKEAWAY_DATE { get; set; }
        public string TYPE { get; set; }
        public string USER_ID { get; set; }
    }

    public class ReturnOrderItemModel
    {
        public decimal ATTR_NAME1 { get; set; }
        public decimal? BASE_PRICE { get; set; }
        public string BATCH_ID { get; set; }
        public decimal? BOM_AMOUNT { get; set; }
        public DateTime CREATED_STAMP { get; set; }
        public decimal DISCOUNT_AMOUNT { get; set; }
        public string DOC_ID { get; set; }
        public string FACILITY_ID { get; set; }
        public string IS_GIFT { get; set; }
        public string IS_SYNC { get; set; }
        public DateTime LAST_UPDATED_STAMP { get; set; }
        public string LINE_NO { get; set; }
        public decimal? MEMBER_POINT { get; set; }
        public string MEMO { get; set; }
        public DateTime POSTING_DATE { get; set; }
        public string PRODUCT_ID { get; set; }
        public string PRODUCT_NAME { get; set; }
        public string PRODUCT_PROMO_ID { get; set; }
        public string PRODUCT_STORE_ID { get; set; }
        public string PROMO_ID { get; set; }
        public decimal QUANTITY { get; set; }
        public decimal RETURN_PRICE { get; set; }
        public decimal? SALE_AMOUNT { get; set; }
        public decimal? UNIT_PRICE { get; set; }
    }
}

namespace PosCommons.Model.ProductStoreEvaluator
{
    public class ProductStoreEvaluator
    {
        public DateTime CREATED_TIME { get; set; }
        public string DOC_ID { get; set; }
        public string EVALUATOR_ID { get; set; }
        public string EVALUATOR_NAME { get; set; }
        public string IS_SYNC { get; set; }
        public string PRODUCT_STORE_ID { get; set; }
        public string PRODUCT_STORE_NAME { get; set; }
        public DateTime UPDATED_TIME { get; set; }
    }
}

namespace PosCommons.Model.Temp
{
    public class ZyStoreTasteTempModel
    {
        public string CORNET { get; set; }
        public string FORMULA_TYPE { get; set; }
        public string ORDER_ID { get; set; }
        public DateTime POSTING_DATE { get; set; }
        public string PRODUCT_ID { get; set; }
        public string PRODUCT_NAME { get; set; }
        public string STATUS { get; set; }
        public string TASTE { get; set; }
    }

    public class ZYPosIntegral
    {
        public string AMOUNT { get; set; }
        public string DESCRIBE { get; set; }
        public string POINTS { get; set; }
    }
}

namespace PosCommons.Model.QrcodeModel
{
    public class SweepstakesAwardsNameDto
    {
    }

    public class QrcodeInfo
    {
        public string qrcodeCode { get; set; }
        public string status { get; set; }
    }
}

namespace PosCommons.Card
{
    public class DTL
    {
        public string amount { get; set; }
        public string cardId { get; set; }
        public string createId { get; set; }
        public string orderId { get; set; }
        public string preNumber { get; set; }
        public string prePaid { get; set; }
        public string productStoreId { get; set; }
        public string type { get; set; }
    }

    public class JsonStr
    {
        public System.Collections.Generic.List<PosCommons.Card.DTL> dtl { get; set; }
    }

    public class CardsParam
    {
        public string cardId { get; set; }
    }

    public class CardInfo
    {
        public string attrName3 { get; set; }
        public string cashAmount { get; set; }
        public string currency { get; set; }
        public string password { get; set; }
        public string rebateAmount { get; set; }
        public string statusId { get; set; }
    }
}
