-- pay.mdb の表 (ビルドが SQLite ファイル pay.mdb にして実行ファイルの横に置く)
create table 依頼人データ(
  データNo integer primary key autoincrement,
  依頼人名 text not null,
  フリガナ text not null,
  敬称 text not null,
  郵便番号 text not null,
  住所１ text not null,
  住所２ text not null,
  電話番号 text not null,
  金額 long not null,
  通信欄１ text not null,
  通信欄２ text not null,
  通信欄３ text not null,
  通信欄４ text not null,
  通信欄５ text not null,
  伝票日付 text not null,
  入金日付 text not null,
  入金額 long not null);
create table 送付履歴データ(
  作成日 text not null,
  依頼人名 text not null,
  フリガナ text not null,
  郵便番号 text not null,
  住所 text not null,
  電話番号 text not null,
  金額 long not null,
  削除フラグ text not null);
create index 送付履歴Ix on 送付履歴データ(作成日);
-- 試用期限 (LIMIT_Z が空なら、初回起動時に limitSet が二か月後の日付を書く)
create table MDBLOCK(
  ID text not null,
  LIMIT_Z text not null);
insert into MDBLOCK values ('1', '');
-- 郵便番号表 (いくつかの都道府県の抜粋)
create table ziptb(
  zipcode text not null,
  kenname text not null,
  shiname text not null,
  choname text not null);
create index ziptbIx on ziptb(zipcode);
insert into ziptb values
  ('0600001','北海道','札幌市中央区','北一条西'),
  ('0400001','北海道','函館市','五稜郭町'),
  ('1000001','東京都','千代田区','千代田'),
  ('1000005','東京都','千代田区','丸の内'),
  ('1000014','東京都','千代田区','永田町'),
  ('1040061','東京都','中央区','銀座'),
  ('1600022','東京都','新宿区','新宿'),
  ('1500002','東京都','渋谷区','渋谷'),
  ('1110032','東京都','台東区','浅草'),
  ('2310023','神奈川県','横浜市中区','山下町'),
  ('2200012','神奈川県','横浜市西区','みなとみらい'),
  ('2480005','神奈川県','鎌倉市','雪ノ下'),
  ('4500002','愛知県','名古屋市中村区','名駅'),
  ('6008216','京都府','京都市下京区','東塩小路町'),
  ('6050073','京都府','京都市東山区','祇園町北側'),
  ('5300001','大阪府','大阪市北区','梅田'),
  ('5420076','大阪府','大阪市中央区','難波'),
  ('5400002','大阪府','大阪市中央区','大阪城'),
  ('8100001','福岡県','福岡市中央区','天神'),
  ('8120012','福岡県','福岡市博多区','博多駅中央街');
