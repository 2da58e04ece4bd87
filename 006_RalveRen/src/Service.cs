/*
 * Maps one billing service plan to a row of the Services table and back. Save inserts when ID is 0
 * and writes the new identity back into ID; otherwise it updates the row with that ID. GetService
 * reads a row by ID and returns null when none matches. HasCustomers counts the Customers rows
 * linked to a service, and Delete removes the service together with its CustomAttribs and
 * Surcharges rows in a single batch. Each method opens and closes its own connection, so calls
 * share no state beyond the object's properties.
 */
using System;
using System.Web;
using System.Data.SqlClient;

namespace RalveRen
{
    public class Service
    {
        /// <summary>
        /// Stored as a smallint, with Credit as 0 and Debit as 1. The short underlying type lets
        /// GetService unbox the column value straight into this enum.
        /// </summary>
        public enum BillingModeTypes : short { Credit, Debit }

        /// <summary>
        /// 0 marks an unsaved service; Save relies on this to choose between INSERT and UPDATE.
        /// </summary>
        public int ID { get; set; }
        public string Name { get; set; }
        public int CompanyID { get; set; }
        public decimal SignupFee { get; set; }
        public decimal MonthlyFee { get; set; }
        /// <summary>
        /// StartTime and EndTime are kept as text and sent as NVarChar(8), so only their first
        /// eight characters reach the database.
        /// </summary>
        public string StartTime { get; set; }
        public string EndTime { get; set; }
        public decimal MinuteFee { get; set; }
        public int MinTime { get; set; }
        public decimal KByteFee { get; set; }
        public decimal MinuteFee2 { get; set; }
        public int MinTime2 { get; set; }
        public int MaxConn { get; set; }
        public int Duration { get; set; }
        public BillingModeTypes BillingModel { get; set; }
        public Int16 BillingDay { get; set; }
        public bool Disable { get; set; }
        public Int16 EAPType { get; set; }
        public int MaxLogin { get; set; }
        public bool EnableSurcharges { get; set; }
        public decimal FirstCallFee { get; set; }
        public decimal ConnectionFee { get; set; }
        public decimal MaintenanceFee { get; set; }
        public int MaintenanceDays { get; set; }
        public bool Activate_On_First_Login { get; set; }
        /// <summary>
        /// Sent as Char(1), so only its first character is stored.
        /// </summary>
        public string DurationType { get; set; }
        public bool IsVoIP { get; set; }

        /// <summary>
        /// Save writes every column from the current property values. A caller editing a service
        /// should therefore start from GetService, or unset properties will overwrite stored
        /// columns with defaults.
        /// </summary>
        public void Save()
        {
            string sql = "";
            if (ID == 0)
            {
                // The insert batch ends by copying SCOPE_IDENTITY() into the output parameter @ID.
                // That function returns the identity generated in this batch's scope, so an
                // identity created by a trigger cannot leak in.
                sql = @"INSERT INTO Services (CompanyID, Name, SignupFee, MonthlyFee, Duration, DurationType,
                        Activate_On_First_Login, BillingDay, MaxConn, MaxLogin, Disable, BillingModel,
                        EAPType, StartTime, EndTime, MinuteFee, MinTime, KByteFee, MinuteFee2, 
                        MinTime2, EnableSurcharges, FirstCallFee, ConnectionFee, MaintenanceFee, 
                        MaintenanceDays, IsVoIP) 
                        VALUES (@CompanyID, @Name, @SignupFee, @MonthlyFee, @Duration, @DurationType,
                        @Activate_On_First_Login, @BillingDay, @MaxConn, @MaxLogin, @Disable, @BillingModel,
                        @EAPType, @StartTime, @EndTime, @MinuteFee, @MinTime, @KByteFee, @MinuteFee2,
                        @MinTime2, @EnableSurcharges, @FirstCallFee, @ConnectionFee, @MaintenanceFee, 
                        @MaintenanceDays, @IsVoIP); SELECT @ID = SCOPE_IDENTITY()";
            }
            else
            {
                // CompanyID is rewritten too, so saving an existing service with a different
                // CompanyID moves it to that company.
                sql = @"UPDATE Services SET CompanyID=@CompanyID, Name=@Name, SignupFee=@SignupFee, 
                        MonthlyFee=@MonthlyFee, Duration=@Duration, DurationType=@DurationType, 
                        Activate_On_First_Login=@Activate_On_First_Login, BillingDay=@BillingDay, 
                        MaxConn=@MaxConn, MaxLogin=@MaxLogin, Disable=@Disable, BillingModel=@BillingModel,
                        EAPType=@EAPType, StartTime=@StartTime, EndTime=@EndTime, MinuteFee=@MinuteFee, 
                        MinTime=@MinTime, KByteFee=@KByteFee, MinuteFee2=@MinuteFee2, MinTime2=@MinTime2, 
                        EnableSurcharges=@EnableSurcharges, FirstCallFee=@FirstCallFee, ConnectionFee=@ConnectionFee, 
                        MaintenanceFee=@MaintenanceFee, MaintenanceDays=@MaintenanceDays, IsVoIP=@IsVoIP WHERE ID=@ID";
            }

            using (SqlConnection cn = new SqlConnection(Utility.GetConnectionString()))
            {
                cn.Open();
                using (SqlCommand cmd = new SqlCommand(sql, cn))
                {
                    cmd.CommandType = System.Data.CommandType.Text;
                    // One parameter set serves both statements; only the direction of @ID changes
                    // below.
                    cmd.Parameters.Add(new SqlParameter("@CompanyID", System.Data.SqlDbType.Int)).Value = CompanyID;
                    // String properties are passed as they are; a null here leaves the parameter
                    // without a value, and SQL Server then rejects the command as missing that
                    // parameter.
                    cmd.Parameters.Add(new SqlParameter("@Name", System.Data.SqlDbType.NVarChar, 50)).Value = Name;
                    // Decimal parameters declare no precision or scale, so ADO.NET infers both
                    // from each value.
                    cmd.Parameters.Add(new SqlParameter("@SignupFee", System.Data.SqlDbType.Decimal)).Value = SignupFee;
                    cmd.Parameters.Add(new SqlParameter("@MonthlyFee", System.Data.SqlDbType.Decimal)).Value = MonthlyFee;
                    cmd.Parameters.Add(new SqlParameter("@Duration", System.Data.SqlDbType.Int)).Value = Duration;
                    cmd.Parameters.Add(new SqlParameter("@DurationType", System.Data.SqlDbType.Char, 1)).Value = DurationType;
                    cmd.Parameters.Add(new SqlParameter("@Activate_On_First_Login", System.Data.SqlDbType.Bit)).Value = Activate_On_First_Login;
                    cmd.Parameters.Add(new SqlParameter("@BillingDay", System.Data.SqlDbType.SmallInt)).Value = BillingDay;
                    cmd.Parameters.Add(new SqlParameter("@MaxConn", System.Data.SqlDbType.Int)).Value = MaxConn;
                    cmd.Parameters.Add(new SqlParameter("@MaxLogin", System.Data.SqlDbType.Int)).Value = MaxLogin;
                    cmd.Parameters.Add(new SqlParameter("@Disable", System.Data.SqlDbType.Bit)).Value = Disable;
                    // The enum is cast to short to match the SmallInt column and the enum's
                    // declared base type.
                    cmd.Parameters.Add(new SqlParameter("@BillingModel", System.Data.SqlDbType.SmallInt)).Value = (short)BillingModel;
                    cmd.Parameters.Add(new SqlParameter("@EAPType", System.Data.SqlDbType.SmallInt)).Value = EAPType;
                    cmd.Parameters.Add(new SqlParameter("@StartTime", System.Data.SqlDbType.NVarChar, 8)).Value = StartTime;
                    cmd.Parameters.Add(new SqlParameter("@EndTime", System.Data.SqlDbType.NVarChar, 8)).Value = EndTime;
                    cmd.Parameters.Add(new SqlParameter("@MinuteFee", System.Data.SqlDbType.Decimal)).Value = MinuteFee;
                    cmd.Parameters.Add(new SqlParameter("@MinTime", System.Data.SqlDbType.Int)).Value = MinTime;
                    cmd.Parameters.Add(new SqlParameter("@KByteFee", System.Data.SqlDbType.Decimal)).Value = KByteFee;
                    cmd.Parameters.Add(new SqlParameter("@MinuteFee2", System.Data.SqlDbType.Decimal)).Value = MinuteFee2;
                    cmd.Parameters.Add(new SqlParameter("@MinTime2", System.Data.SqlDbType.Int)).Value = MinTime2;
                    cmd.Parameters.Add(new SqlParameter("@EnableSurcharges", System.Data.SqlDbType.Bit)).Value = EnableSurcharges;
                    cmd.Parameters.Add(new SqlParameter("@FirstCallFee", System.Data.SqlDbType.Decimal)).Value = FirstCallFee;
                    cmd.Parameters.Add(new SqlParameter("@ConnectionFee", System.Data.SqlDbType.Decimal)).Value = ConnectionFee;
                    cmd.Parameters.Add(new SqlParameter("@MaintenanceFee", System.Data.SqlDbType.Decimal)).Value = MaintenanceFee;
                    cmd.Parameters.Add(new SqlParameter("@MaintenanceDays", System.Data.SqlDbType.Int)).Value = MaintenanceDays;
                    cmd.Parameters.Add(new SqlParameter("@IsVoIP", System.Data.SqlDbType.Bit)).Value = IsVoIP;

                    // For an update @ID is an input that selects the row; for an insert it is an
                    // output that the batch fills.
                    if (ID != 0)
                        cmd.Parameters.Add(new SqlParameter("@ID", System.Data.SqlDbType.Int)).Value = ID;
                    else
                        cmd.Parameters.Add(new SqlParameter("@ID", System.Data.SqlDbType.Int)).Direction = System.Data.ParameterDirection.Output;
                        
                    // This runs the whole batch, including the SELECT that sets @ID; output values
                    // are available once the call returns.
                    cmd.ExecuteNonQuery();

                    // SCOPE_IDENTITY() yields numeric, but assigning it to the int @ID converts
                    // it, so the value unboxes as int. For example, a new row with identity 42
                    // sets ID to 42, and a second Save on the same object then takes the UPDATE
                    // path.
                    if (ID == 0)
                        ID = (int)cmd.Parameters["@ID"].Value;
                }
                cn.Close();
            }
        }

        public static Service GetService(int ServiceID)
        {
            Service s = null;
            using (SqlConnection cn = new SqlConnection(Utility.GetConnectionString()))
            {
                cn.Open();
                using (SqlCommand cmd = new SqlCommand(@"SELECT * FROM Services WITH (NOLOCK) WHERE ID = @ID", cn))
                {
                    cmd.CommandType = System.Data.CommandType.Text;
                    cmd.Parameters.Add(new SqlParameter("@ID", System.Data.SqlDbType.Int)).Value = ServiceID;

                    using (SqlDataReader dr = cmd.ExecuteReader())
                    {
                        if (dr.HasRows)
                        {
                            dr.Read();

                            s = new Service();
                            // A column missing from the result throws IndexOutOfRangeException,
                            // and a NULL numeric or bit column makes Convert throw
                            // InvalidCastException. NULL string columns come back as empty
                            // strings, because DBNull converts to "".
                            s.ID = Convert.ToInt32(dr["ID"]);
                            s.Name = Convert.ToString(dr["Name"]);
                            s.CompanyID = Convert.ToInt32(dr["CompanyID"]);
                            s.SignupFee = Convert.ToDecimal(dr["SignupFee"]);
                            s.MonthlyFee = Convert.ToDecimal(dr["MonthlyFee"]);
                            s.StartTime = Convert.ToString(dr["StartTime"]);
                            s.EndTime = Convert.ToString(dr["EndTime"]);
                            s.MinuteFee = Convert.ToDecimal(dr["MinuteFee"]);
                            s.MinTime = Convert.ToInt32(dr["MinTime"]);
                            // The column is looked up as KbyteFee; the reader falls back to a
                            // case-insensitive name match, so this resolves to the KByteFee column
                            // that Save writes.
                            s.KByteFee = Convert.ToDecimal(dr["KbyteFee"]);
                            s.MinuteFee2 = Convert.ToDecimal(dr["MinuteFee2"]);
                            s.MinTime2 = Convert.ToInt32(dr["MinTime2"]);
                            s.MaxConn = Convert.ToInt32(dr["MaxConn"]);
                            s.Duration = Convert.ToInt32(dr["Duration"]);
                            // This is a direct unbox rather than a Convert call, so it succeeds
                            // only while the column is smallint, matching the enum's short base
                            // type; any other column type throws InvalidCastException.
                            s.BillingModel = (BillingModeTypes)dr["BillingModel"];
                            s.BillingDay = Convert.ToInt16(dr["BillingDay"]);
                            s.Disable = Convert.ToBoolean(dr["Disable"]);
                            s.EAPType = Convert.ToInt16(dr["EAPType"]);
                            s.MaxLogin = Convert.ToInt32(dr["MaxLogin"]);
                            s.EnableSurcharges = Convert.ToBoolean(dr["EnableSurcharges"]);
                            s.FirstCallFee = Convert.ToDecimal(dr["FirstCallFee"]);
                            s.ConnectionFee = Convert.ToDecimal(dr["ConnectionFee"]);
                            s.MaintenanceFee = Convert.ToDecimal(dr["MaintenanceFee"]);
                            s.MaintenanceDays = Convert.ToInt32(dr["MaintenanceDays"]);
                            s.Activate_On_First_Login = Convert.ToBoolean(dr["Activate_On_First_Login"]);
                            s.DurationType = Convert.ToString(dr["DurationType"]);
                            s.IsVoIP = Convert.ToBoolean(dr["IsVoIP"]);
                        }
                    }
                }
                cn.Close();
            }
            return s;
        }

        /// <summary>
        /// Delete does not touch Customers, so callers can use this count to detect services that
        /// still have customers before deleting.
        /// </summary>
        public static bool HasCustomers(int ServiceID)
        {
            bool result = false;
            using (SqlConnection cn = new SqlConnection(Utility.GetConnectionString()))
            {
                cn.Open();
                using (SqlCommand cmd = new SqlCommand(@"SELECT COUNT(ID) FROM Customers WITH (NOLOCK) WHERE ServiceID = @ID", cn))
                {
                    cmd.CommandType = System.Data.CommandType.Text;
                    cmd.Parameters.Add(new SqlParameter("@ID", System.Data.SqlDbType.Int)).Value = ServiceID;

                    // COUNT returns int, so the unboxing cast holds, and any non-zero count gives
                    // true.
                    result = ((int)cmd.ExecuteScalar() != 0);
                }
                cn.Close();
            }
            return result;
        }

        /// <summary>
        /// The three statements run as one batch without an explicit transaction, so each takes
        /// effect on its own; if a later one fails, earlier deletions remain. CustomAttribs and
        /// Surcharges rows go before the Services row they reference by ServiceID.
        /// </summary>
        public static void Delete(int ServiceID)
        {
            using (SqlConnection cn = new SqlConnection(Utility.GetConnectionString()))
            {
                cn.Open();
                using (SqlCommand cmd = new SqlCommand(@"DELETE FROM CustomAttribs WHERE ServiceID = @ID; DELETE FROM Surcharges WHERE ServiceID = @ID; DELETE FROM Services WHERE ID = @ID;" , cn))
                {
                    cmd.CommandType = System.Data.CommandType.Text;
                    cmd.Parameters.Add(new SqlParameter("@ID", System.Data.SqlDbType.Int)).Value = ServiceID;
                    cmd.ExecuteNonQuery();
                }
                cn.Close();
            }
        }
    }
}
