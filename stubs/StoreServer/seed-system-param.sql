-- Seed rows for the store DB stand-in (SQLite): the SYSTEM_PARAM rows that point every back-end
-- address the POS payment plug-in reads at the StoreServer stand-in on http://127.0.0.1:18080/.
-- The plug-in reads SYSTEM_PARAM by PARAM_NAME: SystemCommon.getStringSystemParam and each getNetwork
-- (the backup address) select REGEXP_STR; PARAM_VALUE holds the same value. (Pay.getNetwork() reads only the
-- store's CRMJIFEN_PAY flag, from PARAM_VALUE by PARAM_ID = store id: that row belongs to the store's own seed.)
-- Addresses to which the code appends a path end with '/'; the Qimai *_URL rows are whole addresses.
-- The key, id and Action rows must match stubs/StoreServer/seed.json, which checks the signatures.
--
-- pos.ini keys the code reads for addresses (not in this table):
--   [Card] url = http://127.0.0.1:18080/card/   (PosCommons.Card: url + queryCardStatus / changeCardValue)
--   [Evaluator] evaluatorIP = 127.0.0.1         (Pay, ReturnsPay: http://<evaluatorIP>:10791/inf/ES;
--                                                start StoreServer with 127.0.0.1:10791 as a second address)
-- ZDEV_PARAM_CONTENT holds no address (only the pay-method categories, FL_CODE '1010').
INSERT INTO SYSTEM_PARAM (PARAM_ID, PARAM_NAME, PARAM_VALUE, REGEXP_STR) VALUES
  ('MTCOUPON_URL', 'MTCOUPON_URL', 'http://127.0.0.1:18080/', 'http://127.0.0.1:18080/'),
  ('ZTCRMPAY_URL', 'ZTCRMPAY_URL', 'http://127.0.0.1:18080/', 'http://127.0.0.1:18080/'),
  ('CRMPAY_URL', 'CRMPAY_URL', 'http://127.0.0.1:18080/', 'http://127.0.0.1:18080/'),
  ('RESTFUL_URL', 'RESTFUL_URL', 'http://127.0.0.1:18080/', 'http://127.0.0.1:18080/'),
  ('CRM_PAYCODE_RESTFUL_URL', 'CRM_PAYCODE_RESTFUL_URL', 'http://127.0.0.1:18080/', 'http://127.0.0.1:18080/'),
  ('CRM_PAYCODE_HX_RESTFUL_URL', 'CRM_PAYCODE_HX_RESTFUL_URL', 'http://127.0.0.1:18080/', 'http://127.0.0.1:18080/'),
  ('VIP_MEMBER_URL', 'VIP_MEMBER_URL', 'http://127.0.0.1:18080/', 'http://127.0.0.1:18080/'),
  ('STORE_CAPTURE', 'STORE_CAPTURE', 'http://127.0.0.1:18080/', 'http://127.0.0.1:18080/'),
  -- only drawn into the QR code on the customer screens, never requested by the plug-in
  ('EVALUATE', 'EVALUATE', 'http://127.0.0.1:18080/evaluate', 'http://127.0.0.1:18080/evaluate'),
  ('QM_POINTS_URL', 'QM_POINTS_URL', 'http://127.0.0.1:18080/qimai/', 'http://127.0.0.1:18080/qimai/'),
  ('QM_FILTER_AVAILABLE_COUPONS_URL', 'QM_FILTER_AVAILABLE_COUPONS_URL', 'http://127.0.0.1:18080/qimai/open', 'http://127.0.0.1:18080/qimai/open'),
  ('QM_BALANCE_DEDUCTION_URL', 'QM_BALANCE_DEDUCTION_URL', 'http://127.0.0.1:18080/qimai/open', 'http://127.0.0.1:18080/qimai/open'),
  ('QM_BALANCE_REVERSAL_URL', 'QM_BALANCE_REVERSAL_URL', 'http://127.0.0.1:18080/qimai/open', 'http://127.0.0.1:18080/qimai/open'),
  ('QM_COUPON_VERIFICATION_URL', 'QM_COUPON_VERIFICATION_URL', 'http://127.0.0.1:18080/qimai/open', 'http://127.0.0.1:18080/qimai/open'),
  ('QM_COUPON_REDEMPTION_URL', 'QM_COUPON_REDEMPTION_URL', 'http://127.0.0.1:18080/qimai/open', 'http://127.0.0.1:18080/qimai/open'),
  -- the Qimai Action names and signing values, and the CRM app id and secret of CRMPAY_URL's signature
  ('QM_FILTER_AVAILABLE_COUPONS', 'QM_FILTER_AVAILABLE_COUPONS', 'FilterAvailableCoupons', 'FilterAvailableCoupons'),
  ('QM_BALANCE_DEDUCTION', 'QM_BALANCE_DEDUCTION', 'BalanceDeduction', 'BalanceDeduction'),
  ('QM_BALANCE_REVERSAL', 'QM_BALANCE_REVERSAL', 'BalanceReversal', 'BalanceReversal'),
  ('QM_COUPON_VERIFICATION', 'QM_COUPON_VERIFICATION', 'CouponVerification', 'CouponVerification'),
  ('QM_COUPON_REDEMPTION', 'QM_COUPON_REDEMPTION', 'CouponRedemption', 'CouponRedemption'),
  ('QM_COUPON_REDEMPTION_CHANGTYPE', 'QM_COUPON_REDEMPTION_CHANGTYPE', '2', '2'),
  ('QM_OPEN_ID', 'QM_OPEN_ID', 'pos-open-id', 'pos-open-id'),
  ('QM_GRANTRCODE', 'QM_GRANTRCODE', 'pos-grant-code', 'pos-grant-code'),
  ('QM_OPEN_KEY', 'QM_OPEN_KEY', 'pos-shared-key', 'pos-shared-key'),
  ('CRMPAY_APPID', 'CRMPAY_APPID', 'pos-crm-app', 'pos-crm-app'),
  ('CRMPAY_APPSECERET', 'CRMPAY_APPSECERET', 'pos-crm-secret', 'pos-crm-secret'),
  -- '*' sends every area's member coupons and balance/coupon reversals through the Qimai calls
  ('QM_TEST_AREA', 'QM_TEST_AREA', '*', '*');
