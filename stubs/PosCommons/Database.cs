// Stand-in for the POS host's store database access (PosCommons.Database, PosCommons.Database.BLL):
// DataBase runs the caller's SQL Server SQL on a local SQLite file (Mono.Data.Sqlite), translating
// only the dialect (GETDATE(), TOP n, ISNULL, N'..'), and maps rows onto model classes; DbBLL holds
// the host's queries and saves that the payment plug-in calls. The connection string is read from
// pos.ini ([DataBase] connectionString, e.g. Data Source=pos.db); the schema is stubs/PosHost/store.sql.
using System;
using System.Collections;
using System.Collections.Generic;
using System.Data;
using System.Data.Common;
using System.Data.SqlClient;
using System.Linq;
using System.Text.RegularExpressions;
using Mono.Data.Sqlite;
using System.Reflection;
using PosCommons.Model;
using PosCommons.Model.ProductModel;
using PosCommons.Model.ProductStoreEvaluator;
using PosCommons.Model.ReceiveModel;
using PosCommons.Model.ReturnModel;
using PosCommons.Model.Temp;

namespace PosCommons.Database
{
    public class DataBase
    {
        private SqliteConnection connection;

        /// <summary>The open connection of this DataBase; Close ends it.</summary>
        public DbConnection GetSqlConnection()
        {
            if (connection == null)
            {
                connection = new SqliteConnection(OperateIniFile.OperateIniFile.ReadIniData("DataBase", "connectionString", "", @".\pos.ini"));
                connection.Open();
            }
            return connection;
        }

        public void Close()
        {
            connection?.Dispose();
            connection = null;
        }

        /// <summary>SQL Server's dialect in SQLite's: GETDATE(), ISNULL(, N'..', SELECT TOP n ... (as LIMIT n), and a
        /// batch of DELETE statements without ';' between them.</summary>
        public static string Translate(string sql)
        {
            sql = Regex.Replace(sql, @"(?<=[^;\s])\s+(?=DELETE\s+FROM\b)", "; ", RegexOptions.IgnoreCase);
            sql = Regex.Replace(sql, @"\bGETDATE\s*\(\s*\)", "datetime('now','localtime')", RegexOptions.IgnoreCase);
            sql = Regex.Replace(sql, @"\bISNULL\s*\(", "IFNULL(", RegexOptions.IgnoreCase);
            sql = Regex.Replace(sql, @"(?<![\w'])N'", "'");
            // a date written out by DateTime.ToString() ('12/15/2026 00:00:00'), which SQL Server reads as a date: as stored here
            sql = Regex.Replace(sql, @"'(\d{1,2})/(\d{1,2})/(\d{4}) (\d{1,2}):(\d{2}):(\d{2})'", m => "'" + m.Groups[3].Value + "-" + m.Groups[1].Value.PadLeft(2, '0') + "-"
                + m.Groups[2].Value.PadLeft(2, '0') + " " + m.Groups[4].Value.PadLeft(2, '0') + ":" + m.Groups[5].Value + ":" + m.Groups[6].Value + "'");
            Match top = Regex.Match(sql, @"\bSELECT\s+TOP\s*\(?\s*(\d+)\s*\)?", RegexOptions.IgnoreCase);
            if (top.Success)
                sql = (sql.Substring(0, top.Index) + "SELECT" + sql.Substring(top.Index + top.Length)).TrimEnd().TrimEnd(';') + " LIMIT " + top.Groups[1].Value;
            return sql;
        }

        private SqliteCommand Command(string sql, IEnumerable<SqlParameter> parameters, DbTransaction transaction = null)
        {
            SqliteCommand command = new SqliteCommand(Translate(sql), (SqliteConnection)(transaction?.Connection ?? GetSqlConnection()), (SqliteTransaction)transaction);
            foreach (SqlParameter p in parameters ?? new SqlParameter[0])
                command.Parameters.Add(new SqliteParameter(p.ParameterName, p.Value ?? DBNull.Value));
            return command;
        }

        public DataTable GetDataTable(string sql, Dictionary<string, object> parameters = null)
        {
            return Fill(sql, ToParameters(parameters));
        }

        private static SqlParameter[] ToParameters(Dictionary<string, object> parameters)
        {
            return parameters?.Select(p => new SqlParameter(p.Key.StartsWith("@") ? p.Key : "@" + p.Key, p.Value ?? DBNull.Value)).ToArray();
        }

        /// <summary>The first row, or null when there is none.</summary>
        public DataRow GetDataRow(string sql, Dictionary<string, object> parameters = null)
        {
            DataTable table = GetDataTable(sql, parameters);
            return table.Rows.Count > 0 ? table.Rows[0] : null;
        }

        public List<T> GetDataSql<T>(string sql, SqlParameter[] parameters) where T : new()
        {
            return ToModels<T>(Fill(sql, parameters));
        }

        public List<T> getModelList<T>(string sql, Dictionary<string, object> parameters = null) where T : new()
        {
            return ToModels<T>(GetDataTable(sql, parameters));
        }

        /// <summary>Same as getModelList; the host keeps both names.</summary>
        public List<T> getModelList2<T>(string sql, Dictionary<string, object> parameters = null) where T : new()
        {
            return getModelList<T>(sql, parameters);
        }

        public List<Dictionary<string, object>> getDictionaryList(string sql)
        {
            DataTable table = GetDataTable(sql);
            return table.Rows.Cast<DataRow>()
                .Select(r => table.Columns.Cast<DataColumn>().ToDictionary(c => c.ColumnName, c => r[c]))
                .ToList();
        }

        /// <summary>Runs a statement; the number of rows it touched.</summary>
        public int update(string sql)
        {
            using (SqliteCommand command = Command(sql, null))
                return command.ExecuteNonQuery();
        }

        /// <summary>Runs each statement with the parameters at the same index, in one transaction; false when one fails.</summary>
        public bool update(List<string> sqls, List<Dictionary<string, object>> parameters)
        {
            DbConnection conn = GetSqlConnection();
            using (DbTransaction transaction = conn.BeginTransaction())
            {
                try
                {
                    for (int i = 0; i < sqls.Count; i++)
                        updateData(sqls[i], ToParameters(parameters[i]), conn, transaction);
                    transaction.Commit();
                    return true;
                }
                catch (SqliteException)
                {
                    transaction.Rollback();
                    return false;
                }
            }
        }

        public int updateData(string sql, SqlParameter[] parameters, DbConnection conn, DbTransaction transaction)
        {
            using (SqliteCommand command = Command(sql, parameters, transaction))
                return command.ExecuteNonQuery();
        }

        private DataTable Fill(string sql, SqlParameter[] parameters)
        {
            using (SqliteCommand command = Command(sql, parameters))
            {
                DataTable table = new DataTable();
                using (SqliteDataAdapter adapter = new SqliteDataAdapter(command)) adapter.Fill(table);
                return table;
            }
        }

        /// <summary>A column fills the property of the same name, or of its camel-case name (PAYMENT_METHOD_TYPE_ID → paymentMethodTypeId).</summary>
        private static List<T> ToModels<T>(DataTable table) where T : new()
        {
            var columns = new List<KeyValuePair<DataColumn, PropertyInfo>>();
            foreach (DataColumn column in table.Columns)
            {
                string key = column.ColumnName.Replace("_", "");
                PropertyInfo property = typeof(T).GetProperties()
                    .FirstOrDefault(p => p.CanWrite && string.Equals(p.Name.Replace("_", ""), key, StringComparison.OrdinalIgnoreCase));
                if (property != null) columns.Add(new KeyValuePair<DataColumn, PropertyInfo>(column, property));
            }
            var list = new List<T>();
            foreach (DataRow row in table.Rows)
            {
                T model = new T();
                foreach (var c in columns)
                {
                    if (row.IsNull(c.Key)) continue;
                    Type type = Nullable.GetUnderlyingType(c.Value.PropertyType) ?? c.Value.PropertyType;
                    c.Value.SetValue(model, Convert.ChangeType(row[c.Key], type));
                }
                list.Add(model);
            }
            return list;
        }
    }
}

namespace PosCommons.Database.BLL
{
    /// <summary>The host's queries and saves; a failure comes back as flag "F" with its message.</summary>
    public class DbBLL
    {
        /// <summary>The payments of one order made with one payment method.</summary>
        public static ReturnBaseModel queryPayMoneyByMethodType(string orderId, string paymentMethodTypeId, ref DataTable dt)
        {
            return Query("SELECT * FROM PAYMENT WHERE ORDER_ID=@orderId AND PAYMENT_METHOD_TYPE_ID=@typeId", orderId, paymentMethodTypeId, ref dt);
        }

        /// <summary>The takeaway order behind one order's payment with a takeaway platform's method.</summary>
        public static ReturnBaseModel queryTakeByMethodType(string orderId, string paymentMethodTypeId, ref DataTable dt)
        {
            return Query("SELECT oh.* FROM ORDER_HEADER oh JOIN PAYMENT p ON p.ORDER_ID=oh.ORDER_ID WHERE oh.ORDER_ID=@orderId AND p.PAYMENT_METHOD_TYPE_ID=@typeId",
                orderId, paymentMethodTypeId, ref dt);
        }

        /// <summary>The store's warehouse for goods in good order.</summary>
        public static string queryFacilityId(string storeId)
        {
            return FacilityOf(storeId, "WAREHOUSE");
        }

        /// <summary>The store's warehouse for faulty goods.</summary>
        public static string queryFFacilityId(string storeId)
        {
            return FacilityOf(storeId, "DEFECTIVE");
        }

        /// <summary>The store's setting constantId.</summary>
        public static void DllControl(string storeId, string constantId, ref List<DllConstantModel> list)
        {
            list = new DataBase().getModelList<DllConstantModel>(
                "SELECT * FROM DLL_CONSTANT WHERE PRODUCT_STORE_ID=@storeId AND CONSTANT_ID=@constantId",
                new Dictionary<string, object> { { "storeId", storeId }, { "constantId", constantId } });
        }

        /// <summary>Saves a sale: its header, lines, discounts, delivery, payments and stock moves, in one transaction.</summary>
        public static ReturnBaseModel SaleDataInsert2(OrderHeaderModel header, ReserveOrderHeaderModel reserveHeader, List<OrderItemModel> items,
            List<OrderDiscout> discounts, DeliveryHeaderModel deliveryHeader, List<DeliveryItemModel> deliveryItems, List<PaymentModel> payments,
            List<MiyaPaymentModel> miyaPayments, List<InventoryTransferModel> inventory, string saleOrderId)
        {
            return Save(("ORDER_HEADER", header), ("RESERVE_ORDER_HEADER", reserveHeader), ("ORDER_ITEM", items), ("ORDER_DISCOUNT", discounts),
                ("DELIVERY_HEADER", deliveryHeader), ("DELIVERY_ITEM", deliveryItems), ("PAYMENT", payments), ("MIYA_PAYMENT", miyaPayments),
                ("INVENTORY_TRANSFER", inventory));
        }

        /// <summary>Saves a return: its header, lines, discounts, refunds, goods received back and stock moves, in one transaction.</summary>
        public static ReturnBaseModel ReturnDataInsert(ReturnOrderHeadModel header, List<ReturnOrderItemModel> items, List<ReturnOrderDiscout> discounts,
            List<RefundOrderModel> refunds, ReceiveHeaderModel receiveHeader, List<ReceiveItemModel> receiveItems, List<InventoryTransferModel> inventory,
            List<MiyaPaymentModel> miyaPayments, List<ReturnItem> returnItems, List<PayItem> payList, string serialNum)
        {
            // the original order keeps count of what went back: its lines' quantities and its payments' amounts
            var updates = (returnItems ?? new List<ReturnItem>()).Select(i => ("UPDATE ORDER_ITEM SET RETURN_QUANTITY=IFNULL(RETURN_QUANTITY,0)+@n WHERE ORDER_ID=@id AND ORDER_ITEM_SEQ_ID=@key",
                    new[] { new SqlParameter("@n", Convert.ToDecimal(i.saleNum)), new SqlParameter("@id", serialNum), new SqlParameter("@key", i.orderLineNo) }))
                .Concat((payList ?? new List<PayItem>()).Select(p => ("UPDATE PAYMENT SET RETURN_AMOUNT=IFNULL(RETURN_AMOUNT,0)+@n WHERE ORDER_ID=@id AND PAYMENT_METHOD_TYPE_ID=@key",
                    new[] { new SqlParameter("@n", p.maxAmount), new SqlParameter("@id", serialNum), new SqlParameter("@key", p.payMethodTypeId) })));
            return Save(updates, ("RETURN_ORDER_HEAD", header), ("RETURN_ITEM", items), ("RETURN_DISCOUNT", discounts), ("REFUND_ORDER", refunds),
                ("RECEIVE_HEADER", receiveHeader), ("RECEIVE_ITEM", receiveItems), ("INVENTORY_TRANSFER", inventory), ("MIYA_PAYMENT", miyaPayments));
        }

        public static ReturnBaseModel InsertEvaluator(List<ProductStoreEvaluator> evaluators)
        {
            return Save(("PRODUCT_STORE_EVALUATOR", evaluators));
        }

        public static ReturnBaseModel insertBlanking(List<ZyStoreTasteTempModel> tastes)
        {
            return Save(("ZY_STORE_TASTE_TEMP", tastes));
        }

        private static ReturnBaseModel Query(string sql, string orderId, string paymentMethodTypeId, ref DataTable dt)
        {
            try
            {
                dt = new DataBase().GetDataTable(sql, new Dictionary<string, object> { { "orderId", orderId }, { "typeId", paymentMethodTypeId } });
                return new ReturnBaseModel { flag = "S" };
            }
            catch (Exception ex)
            {
                return new ReturnBaseModel { flag = "F", msg = ex.Message };
            }
        }

        private static string FacilityOf(string storeId, string facilityTypeId)
        {
            DataRow row = new DataBase().GetDataRow("SELECT FACILITY_ID FROM FACILITY WHERE PRODUCT_STORE_ID=@storeId AND FACILITY_TYPE_ID=@typeId",
                new Dictionary<string, object> { { "storeId", storeId }, { "typeId", facilityTypeId } });
            return row?["FACILITY_ID"].ToString();
        }

        /// <summary>Inserts each model (or each model of a list) as a row of its table, its properties as the columns.</summary>
        private static ReturnBaseModel Save(params (string table, object rows)[] tables)
        {
            return Save(new (string, SqlParameter[])[0], tables);
        }

        /// <summary>The inserts, then the updates (SQL and its parameters), all in one transaction.</summary>
        private static ReturnBaseModel Save(IEnumerable<(string sql, SqlParameter[] parameters)> updates, params (string table, object rows)[] tables)
        {
            DataBase db = new DataBase();
            try
            {
                DbConnection connection = db.GetSqlConnection();
                using (DbTransaction transaction = connection.BeginTransaction())
                {
                    foreach (var (table, rows) in tables)
                    {
                        IEnumerable models = rows as IEnumerable ?? (rows == null ? new object[0] : new[] { rows });
                        foreach (object model in models)
                        {
                            PropertyInfo[] properties = model.GetType().GetProperties();
                            string sql = "INSERT INTO " + table + " (" + string.Join(",", properties.Select(p => p.Name))
                                + ") VALUES (" + string.Join(",", properties.Select(p => "@" + p.Name)) + ")";
                            db.updateData(sql, properties.Select(p => new SqlParameter("@" + p.Name, p.GetValue(model) ?? DBNull.Value)).ToArray(),
                                connection, transaction);
                        }
                    }
                    foreach (var (sql, parameters) in updates)
                        db.updateData(sql, parameters, connection, transaction);
                    transaction.Commit();
                }
                return new ReturnBaseModel { flag = "S" };
            }
            catch (Exception ex)
            {
                return new ReturnBaseModel { flag = "F", msg = ex.Message };
            }
            finally
            {
                db.Close();
            }
        }
    }
}
