/*
 * Holds an order's lines keyed by line number and works out, per line, how much stock to take out
 * and how much is left once invoiced quantities are applied. Static lookup classes read
 * pricelists, tax codes, tender types and terms from SQL Server tables, and fall back to a fixed
 * value or a module default when a name is empty or not found. Every lookup opens the connection
 * only if it is not already open and closes only a connection it opened itself. So when one lookup
 * calls another, the inner call leaves the connection open for the outer one. A transaction, when
 * given, is attached to each command so the reads run inside the caller's transaction.
 */
namespace NorreLio.Integration
{
  /// <summary>
  /// A set of order lines with one entry per LineNo, checked as a whole to see whether the order is
  /// fully invoiced.
  /// </summary>
  internal class OrderConvert
  {
    /// <summary>
    /// Keyed by OrderLine.LineNo at the time Add is called; changing a line's LineNo afterwards
    /// does not re-key it.
    /// </summary>
    private System.Collections.Generic.Dictionary<int, OrderLine> lines;

    /// <summary>
    /// The setter swaps in a different dictionary, and Add, LineByLineNo, IsCompleted and
    /// LineExists all work on whichever dictionary is current.
    /// </summary>
    public System.Collections.Generic.Dictionary<int, OrderLine> Lines
    {
      get
      {
        return this.lines;
      }
      set
      {
        this.lines = value;
      }
    }

    public OrderConvert() => this.lines = new System.Collections.Generic.Dictionary<int, OrderLine>();
    /// <summary>
    /// Uses Dictionary.Add, so a second line with a LineNo already present throws ArgumentException
    /// instead of replacing the first.
    /// </summary>
    public void Add(OrderLine line) => this.lines.Add(line.LineNo, line);

    /// <summary>
    /// TryGetValue leaves orderLine null when the number is absent, so callers get null rather than
    /// an exception for an unknown line.
    /// </summary>
    public OrderLine LineByLineNo(int lineNo)
    {
      OrderLine orderLine = (OrderLine) null;
      this.lines.TryGetValue(lineNo, out orderLine);
      return orderLine;
    }

    /// <summary>
    /// Stops at the first line that is not completed. An order with no lines counts as completed,
    /// because the loop never runs and the flag stays true.
    /// </summary>
    public bool IsCompleted()
    {
      bool flag = true;
      foreach (System.Collections.Generic.KeyValuePair<int, OrderLine> line in this.lines)
      {
        if (!line.Value.IsLineCompleted())
        {
          flag = false;
          break;
        }
      }
      return flag;
    }

    public bool LineExists(int lineNo) => this.lines.ContainsKey(lineNo);
  }

  /// <summary>
  /// One order line holding two parallel quantity sets: plain quantities and "Stock" quantities.
  /// Each calculation compares a remaining figure only with the invoice figure of the same set.
  /// </summary>
  internal class OrderLine
  {
    private string partnumber = string.Empty;
    private string location = string.Empty;
    private int lineNo;
    /// <summary>
    /// Of these quantities, only the Remaining and OnInvoice figures feed the calculations below;
    /// QuantityOriginal and QuantityOriginalStock are stored but not read by this class.
    /// </summary>
    private decimal quantityOriginal;
    private decimal quantityOriginalRemaining;
    private decimal quantityOriginalStock;
    private decimal quantityOriginalStockRemaining;
    private decimal quantityOnInvoice;
    private decimal quantityOnInvoiceStock;
    private string partExtendDesc = string.Empty;

    public string PartNumber
    {
      get
      {
        return this.partnumber;
      }
      set
      {
        this.partnumber = value;
      }
    }

    public string Location
    {
      get
      {
        return this.location;
      }
      set
      {
        this.location = value;
      }
    }

    public int LineNo
    {
      get
      {
        return this.lineNo;
      }
      set
      {
        this.lineNo = value;
      }
    }

    public decimal QuantityOriginal
    {
      get
      {
        return this.quantityOriginal;
      }
      set
      {
        this.quantityOriginal = value;
      }
    }

    public decimal QuantityOriginalRemaining
    {
      get
      {
        return this.quantityOriginalRemaining;
      }
      set
      {
        this.quantityOriginalRemaining = value;
      }
    }

    public decimal QuantityOriginalStock
    {
      get
      {
        return this.quantityOriginalStock;
      }
      set
      {
        this.quantityOriginalStock = value;
      }
    }

    public decimal QuantityOriginalStockRemaining
    {
      get
      {
        return this.quantityOriginalStockRemaining;
      }
      set
      {
        this.quantityOriginalStockRemaining = value;
      }
    }

    public decimal QuantityOnInvoice
    {
      get
      {
        return this.quantityOnInvoice;
      }
      set
      {
        this.quantityOnInvoice = value;
      }
    }

    public decimal QuantityOnInvoiceStock
    {
      get
      {
        return this.quantityOnInvoiceStock;
      }
      set
      {
        this.quantityOnInvoiceStock = value;
      }
    }

    public string PartExtendDesc
    {
      get
      {
        return this.partExtendDesc;
      }
      set
      {
        this.partExtendDesc = value;
      }
    }

    /// <summary>
    /// A line is completed when the invoice covers all remaining stock. For example, remaining 5
    /// and invoiced 5 gives true, while remaining 5 and invoiced 3 gives false.
    /// </summary>
    public bool IsLineCompleted()
    {
      return this.quantityOriginalStockRemaining <= this.quantityOnInvoiceStock;
    }

    /// <summary>
    /// Returns the smaller of remaining stock and invoiced stock, so no more stock is taken out
    /// than is still outstanding. For example, remaining 5 and invoiced 3 gives 3; remaining 5 and
    /// invoiced 8 gives 5.
    /// </summary>
    public decimal QuantityToRemoveFromStock()
    {
      decimal quantityToRemoveFromStock = decimal.Zero;
      // An exact zero remaining returns zero before any comparison, whatever the invoiced stock
      // is.
      if (this.quantityOriginalStockRemaining == decimal.Zero)
        quantityToRemoveFromStock = decimal.Zero;
      else if (this.quantityOriginalStockRemaining <= this.quantityOnInvoiceStock)
        quantityToRemoveFromStock = this.quantityOriginalStockRemaining;
      else
        quantityToRemoveFromStock = this.quantityOnInvoiceStock;
      return quantityToRemoveFromStock;
    }

    /// <summary>
    /// The stock still outstanding after this invoice, never below zero when the invoice covers it.
    /// For example, remaining 5 and invoiced 3 gives 2; remaining 5 and invoiced 8 gives 0.
    /// Together with QuantityToRemoveFromStock this adds back up to the remaining stock when that
    /// is not negative.
    /// </summary>
    public decimal QuantityRemainingStock()
    {
      decimal remainingStock = decimal.Zero;
      if (this.quantityOriginalStockRemaining == decimal.Zero)
        remainingStock = decimal.Zero;
      else if (this.quantityOriginalStockRemaining <= this.quantityOnInvoiceStock)
        remainingStock = decimal.Zero;
      else
        remainingStock = this.quantityOriginalStockRemaining - this.quantityOnInvoiceStock;
      return remainingStock;
    }

    /// <summary>
    /// Same rule as QuantityRemainingStock but on the plain quantities. For example, remaining 10
    /// and invoiced 4 gives 6; invoiced 12 gives 0.
    /// </summary>
    public decimal QuantityRemaining()
    {
      decimal quantityRemaining = decimal.Zero;
      if (this.quantityOriginalRemaining == decimal.Zero)
        quantityRemaining = decimal.Zero;
      else if (this.quantityOriginalRemaining <= this.quantityOnInvoice)
        quantityRemaining = decimal.Zero;
      else
        quantityRemaining = this.quantityOriginalRemaining - this.quantityOnInvoice;
      return quantityRemaining;
    }
  }

  /// <summary>
  /// Looks up pricelist names in tblPricelists.
  /// </summary>
  internal class Pricelists
  {
    /// <summary>
    /// Returns the stored pricelist name when a row matches. It returns "REGULAR" when the name is
    /// empty or no row matches. Any database error is rethrown after the finally block has closed a
    /// connection this method opened.
    /// </summary>
    public static string CheckIfPricelistExists(
      string name,
      ref System.Data.SqlClient.SqlConnection connection,
      ref System.Data.SqlClient.SqlTransaction transaction)
    {
      string str = string.Empty;
      bool close = true;
      try
      {
        // An empty name returns before the connection is touched, so no query runs.
        if (name.Length == 0)
          return "REGULAR";
        // close records who owns the connection. It becomes false when the caller passed an open
        // connection, so the finally block leaves that connection open for the caller's further
        // work or transaction.
        if (connection.State == System.Data.ConnectionState.Open)
          close = false;
        else
          connection.Open();
        System.Data.SqlClient.SqlCommand sqlCommand = new System.Data.SqlClient.SqlCommand("select strPricelist from tblPricelists where strPricelist = @strPricelist", connection);
        sqlCommand.Parameters.AddWithValue("@strPricelist", (object) name);
        if (transaction != null)
          sqlCommand.Transaction = transaction;
        object obj = sqlCommand.ExecuteScalar();
        // ExecuteScalar gives null when no row matches, and that case falls back to "REGULAR".
        str = obj != null ? System.Convert.ToString(obj) : "REGULAR";
      }
      catch (System.Exception ex)
      {
        str = string.Empty;
        throw ex;
      }
      finally
      {
        // The empty-name early return leaves close true even though this method never opened the
        // connection. The name length check keeps a connection the caller already had open from
        // being closed.
        if (name.Length > 0 && close && connection.State != System.Data.ConnectionState.Closed)
          connection.Close();
      }
      return str;
    }
  }

  /// <summary>
  /// Looks up tax codes in tblTaxCodes, falling back to the module's default code.
  /// </summary>
  internal class TaxCodes
    {
        /// <summary>
        /// Returns "01" for an empty code without querying. Otherwise it returns the matching code,
        /// or the default for the module when there is no match. The default can itself be empty if
        /// no row carries the module's default flag.
        /// </summary>
        public static string CheckIfTaxCodeExists(Module module, string taxCode, ref System.Data.SqlClient.SqlConnection connection, ref System.Data.SqlClient.SqlTransaction transaction)
        {
            string str = string.Empty;
            var close = true;
            try
            {
                if (taxCode.Length == 0)
                    return ("01");
                if (connection.State == System.Data.ConnectionState.Open)
                    close = false;
                else
                    connection.Open();
                var cmd = new System.Data.SqlClient.SqlCommand("select strTaxCode from tblTaxCodes where strTaxCode = @strTaxCode", connection);
                cmd.Parameters.AddWithValue("@strTaxCode", taxCode);
                if (transaction != null)
                    cmd.Transaction = transaction;
                // Convert.ToString turns the null from a missing row into an empty string, and
                // that empty string drives the fallback below.
                str = System.Convert.ToString(cmd.ExecuteScalar());
                // The default lookup finds the connection already open and so leaves it open; this
                // method's finally decides whether to close it.
                if (str.Length == 0) //tax code does not exists
                    str = TaxCodes.GetDefaultTaxCode(module, ref connection, ref transaction);
            }
            catch (System.Exception ex)
            {
                str = string.Empty;
                throw ex;
            }
            finally
            {
                // Uses the same owner rule as the pricelist lookup: the empty-code return never
                // opened the connection, so the length check keeps it from being closed here.
                if (taxCode.Length > 0 && close && connection.State != System.Data.ConnectionState.Closed)
                    connection.Close();
            }
            return str;
        }

        /// <summary>
        /// Returns the first tax code flagged as default for customers (AR) or vendors (AP), or an
        /// empty string when none is flagged.
        /// </summary>
        public static string GetDefaultTaxCode(Module module, ref System.Data.SqlClient.SqlConnection connection, ref System.Data.SqlClient.SqlTransaction transaction)
        {
            string str = string.Empty;
            var close = true;
            try
            {
                if (connection.State == System.Data.ConnectionState.Open)
                    close = false;
                else
                    connection.Open();
                var select = string.Empty;
                // The module picks which default flag column is filtered on.
                if (module == Module.AR)
                    select = "select strTaxCode from tblTaxCodes where bitDefCustomers = 1";
                else if (module == Module.AP)
                    select = "select strTaxCode from tblTaxCodes where bitDefVendors = 1";
                var cmd = new System.Data.SqlClient.SqlCommand(select, connection);
                if (transaction != null)
                    cmd.Transaction = transaction;
                // If several rows carry the flag, ExecuteScalar returns the first one the server
                // produces, because no order is given.
                str = System.Convert.ToString(cmd.ExecuteScalar());
            }
            catch (System.Exception ex)
            {
                str = string.Empty;
                throw ex;
            }
            finally
            {
                if (close && connection.State != System.Data.ConnectionState.Closed)
                    connection.Close();
            }
            return str;
        }
    }

  /// <summary>
  /// A tender type row, filled by TenderTypes.GetDetails. Properties not loaded keep the initial
  /// values below.
  /// </summary>
  internal class TenderType : Base
  {
    private string name = string.Empty;
    private string description = string.Empty;
    private string accountNumber = "";
    private bool inActive = false;
    private bool isAccount = false;
    /// <summary>
    /// -1 is the value left when no row was read; GetDetails stores the table's position minus one.
    /// </summary>
    private int index = -1;
    private bool isForeignAccount = false;
    private string accountCurrencyCode;
    /// <summary>
    /// This constructor builds 100 with a scale of 2 decimal places, so the starting rate is 1.00.
    /// GetDetails does not overwrite it.
    /// </summary>
    private decimal bankExchangeRate = new decimal(100, 0, 0, false, (byte) 2);

    public string Name
    {
      get
      {
        return this.name;
      }
      set
      {
        this.name = value;
      }
    }

    public string Description
    {
      get
      {
        return this.description;
      }
      set
      {
        this.description = value;
      }
    }

    public string AccountNumber
    {
      get
      {
        return this.accountNumber;
      }
      set
      {
        this.accountNumber = value;
      }
    }

    public bool InActive
    {
      get
      {
        return this.inActive;
      }
      set
      {
        this.inActive = value;
      }
    }

    public bool IsAccount
    {
      get
      {
        return this.isAccount;
      }
      set
      {
        this.isAccount = value;
      }
    }

    public int Index
    {
      get
      {
        return this.index;
      }
      set
      {
        this.index = value;
      }
    }

    /// <summary>
    /// These three are set only when the database version is high enough (see GetDetails);
    /// otherwise they stay at false, null and 0.
    /// </summary>
    public bool CashbookIntegration { get; set; }

    public string IPAddress { get; set; }

    public int Port { get; set; }

    public bool IsForeignAccount
    {
      get
      {
        return this.isForeignAccount;
      }
      set
      {
        this.isForeignAccount = value;
      }
    }

    public string AccountCurrencyCode
    {
      get
      {
        return this.accountCurrencyCode;
      }
      set
      {
        this.accountCurrencyCode = value;
      }
    }

    public decimal BankExchangeRate
    {
      get
      {
        return this.bankExchangeRate;
      }
      set
      {
        this.bankExchangeRate = value;
      }
    }

    public TenderType()
    {
    }

    /// <summary>
    /// Only the name is set; every other member keeps its initial value until a lookup fills it.
    /// </summary>
    public TenderType(string name) => this.Name = name;
  }
  /// <summary>
  /// Reads tender types from tblTenderTypes.
  /// </summary>
  internal class TenderTypes
  {
    /// <summary>
    /// Returns a TenderType carrying the requested name. Exists is set from whether a row matched,
    /// and the other fields are filled only when it did. The name itself comes from the argument,
    /// not from the row.
    /// </summary>
    public static TenderType GetDetails(
      string name,
      ref System.Data.SqlClient.SqlConnection connection,
      ref System.Data.SqlClient.SqlTransaction transaction)
    {
      TenderType details = new TenderType(name);
      bool close = true;
      try
      {
        if (connection.State == System.Data.ConnectionState.Open)
          close = false;
        else
          connection.Open();
        System.Data.SqlClient.SqlCommand sqlCommand = new System.Data.SqlClient.SqlCommand("select * from tblTenderTypes where strName = @strName", connection);
        sqlCommand.Parameters.AddWithValue("@strName", (object) name);
        if (transaction != null)
          sqlCommand.Transaction = transaction;
        using (System.Data.SqlClient.SqlDataReader sqlDataReader = sqlCommand.ExecuteReader())
        {
          // HasRows is checked before Read, so a missing name returns the object with only Name
          // set and Exists false.
          details.Exists = sqlDataReader.HasRows;
          if (details.Exists)
          {
            sqlDataReader.Read();
            // Columns are read by position from select *, so the table's column order must match
            // these indexes: 1 description, 2 account number (may be null and is then skipped), 3
            // inactive, 4 account flag, 5 display position.
            details.Description = System.Convert.ToString(sqlDataReader[1]);
            if (!sqlDataReader.IsDBNull(2))
              details.AccountNumber = System.Convert.ToString(sqlDataReader[2]);
            details.InActive = System.Convert.ToBoolean(sqlDataReader[3]);
            details.IsAccount = System.Convert.ToBoolean(sqlDataReader[4]);
            // The stored position is shifted to start at zero; for example, a stored 1 becomes
            // Index 0.
            details.Index = System.Convert.ToInt32(sqlDataReader[5]) - 1;
            // Columns 6, 7 and 8 are read only when Common.DatabaseVersion reaches each threshold,
            // so older schemas without those columns are not indexed past their end.
            if (Common.DatabaseVersion >= 1250)
              details.CashbookIntegration = System.Convert.ToBoolean(sqlDataReader[6]);
            if (Common.DatabaseVersion >= 1251)
            {
              details.IPAddress = System.Convert.ToString(sqlDataReader[7]);
              details.Port = System.Convert.ToInt32(sqlDataReader[8]);
            }
            sqlDataReader.Close();
          }
        }
      }
      catch (System.Exception ex)
      {
        details = new TenderType(name);
        throw ex;
      }
      finally
      {
        if (close && connection.State != System.Data.ConnectionState.Closed)
          connection.Close();
      }
      return details;
    }

    /// <summary>
    /// Returns every tender type except 'Split Payment', ordered by intDisplayOrder, each one fully
    /// loaded through GetDetails.
    /// </summary>
    public static System.Collections.Generic.List<TenderType> GetAllItems(
      ref System.Data.SqlClient.SqlConnection connection,
      ref System.Data.SqlClient.SqlTransaction transaction)
    {
      System.Collections.Generic.List<TenderType> allItems = new System.Collections.Generic.List<TenderType>();
      bool close = true;
      try
      {
        if (connection.State == System.Data.ConnectionState.Open)
          close = false;
        else
          connection.Open();
        System.Data.SqlClient.SqlCommand sqlCommand = new System.Data.SqlClient.SqlCommand("select strName from tblTenderTypes where strName <> 'Split Payment' order by intDisplayOrder", connection);
        if (transaction != null)
          sqlCommand.Transaction = transaction;
        // Names are collected and the reader is disposed before any detail lookup, because a
        // connection can't run another command while a data reader is still open on it.
        System.Collections.Generic.List<string> stringList = new System.Collections.Generic.List<string>();
        using (System.Data.SqlClient.SqlDataReader sqlDataReader = sqlCommand.ExecuteReader())
        {
          while (sqlDataReader.Read())
            stringList.Add(System.Convert.ToString(sqlDataReader[0]));
          sqlDataReader.Close();
        }
        TenderType tenderType;
        // Each GetDetails call finds the connection open and leaves it open, so one connection
        // serves the whole loop and is closed once in the finally below.
        foreach (string name in stringList)
        {
          tenderType = TenderTypes.GetDetails(name, ref connection, ref transaction);
          allItems.Add(tenderType);
        }
      }
      catch (System.Exception ex)
      {
        allItems = new System.Collections.Generic.List<TenderType>();
        throw ex;
      }
      finally
      {
        if (close && connection.State != System.Data.ConnectionState.Closed)
          connection.Close();
      }
      return allItems;
    }

    /// <summary>
    /// Returns the first tender type flagged as an account type, or an empty TenderType when none
    /// is flagged.
    /// </summary>
    public static TenderType GetOnAccount(
      ref System.Data.SqlClient.SqlConnection connection,
      ref System.Data.SqlClient.SqlTransaction transaction)
    {
      bool close = true;
      TenderType onAccount = new TenderType();
      try
      {
        if (connection.State == System.Data.ConnectionState.Open)
          close = false;
        else
          connection.Open();
        // With no order by, "top 1" picks whichever flagged row the server returns first when
        // several exist.
        System.Data.SqlClient.SqlCommand sqlCommand = new System.Data.SqlClient.SqlCommand("select top 1 strName from tblTenderTypes where bitAccount = 1", connection);
        if (transaction != null)
          sqlCommand.Transaction = transaction;
        object obj = sqlCommand.ExecuteScalar();
        // The found name is passed to GetDetails so that all columns are loaded, not just the
        // name.
        if (obj != null)
          onAccount = TenderTypes.GetDetails(obj.ToString(), ref connection, ref transaction);
      }
      catch (System.Exception ex)
      {
        onAccount = new TenderType();
        throw ex;
      }
      finally
      {
        if (close && connection.State != System.Data.ConnectionState.Closed)
          connection.Close();
      }
      return onAccount;
    }
  }

  /// <summary>
  /// A payment term row, filled by Terms.GetDetails. A Term built without a lookup starts with 30
  /// net days, 10 settlement days, PayPeriod and Day.
  /// </summary>
  internal class Term : Base
  {
    private string name = string.Empty;
    private NorreLio.Classes.mEntEnums.PL_TermsAllowedIn allowedIn = NorreLio.Classes.mEntEnums.PL_TermsAllowedIn.PayPeriod;
    private NorreLio.Classes.mEntEnums.PL_TermType termType;
    private int netDays = 30;
    private NorreLio.Classes.mEntEnums.PL_TermsNetCalculatedFrom netCalcBy;
    private decimal settleDiscount;
    private int settleDays = 10;
    private NorreLio.Classes.mEntEnums.PL_TermsSettleCalculatedFrom settleCalcBy;
    private NorreLio.Classes.mEntEnums.PL_TermsStatementDateIs statementCalcBy;
    private bool isCOD;
    private bool defaultForVendors;
    private bool defaultForCustomers;
    private NorreLio.Classes.mEntEnums.PL_TermsCalNetCalculatedBy calNetCalcBy = NorreLio.Classes.mEntEnums.PL_TermsCalNetCalculatedBy.Day;

    public string Name
    {
      get
      {
        return this.name;
      }
      set
      {
        this.name = value;
      }
    }

    public NorreLio.Classes.mEntEnums.PL_TermsAllowedIn AllowedIn
    {
      get
      {
        return this.allowedIn;
      }
      set
      {
        this.allowedIn = value;
      }
    }

    public NorreLio.Classes.mEntEnums.PL_TermType TermType
    {
      get
      {
        return this.termType;
      }
      set
      {
        this.termType = value;
      }
    }

    public int NetDays
    {
      get
      {
        return this.netDays;
      }
      set
      {
        this.netDays = value;
      }
    }

    public NorreLio.Classes.mEntEnums.PL_TermsNetCalculatedFrom NetCalcBy
    {
      get
      {
        return this.netCalcBy;
      }
      set
      {
        this.netCalcBy = value;
      }
    }

    public decimal SettleDiscount
    {
      get
      {
        return this.settleDiscount;
      }
      set
      {
        this.settleDiscount = value;
      }
    }

    public int SettleDays
    {
      get
      {
        return this.settleDays;
      }
      set
      {
        this.settleDays = value;
      }
    }

    public NorreLio.Classes.mEntEnums.PL_TermsSettleCalculatedFrom SettleCalcBy
    {
      get
      {
        return this.settleCalcBy;
      }
      set
      {
        this.settleCalcBy = value;
      }
    }

    public NorreLio.Classes.mEntEnums.PL_TermsStatementDateIs StatementCalcBy
    {
      get
      {
        return this.statementCalcBy;
      }
      set
      {
        this.statementCalcBy = value;
      }
    }

    public bool IsCOD
    {
      get
      {
        return this.isCOD;
      }
      set
      {
        this.isCOD = value;
      }
    }

    public bool DefaultForVendors
    {
      get
      {
        return this.defaultForVendors;
      }
      set
      {
        this.defaultForVendors = value;
      }
    }

    public bool DefaultForCustomers
    {
      get
      {
        return this.defaultForCustomers;
      }
      set
      {
        this.defaultForCustomers = value;
      }
    }

    public NorreLio.Classes.mEntEnums.PL_TermsCalNetCalculatedBy CalNetCalcBy
    {
      get
      {
        return this.calNetCalcBy;
      }
      set
      {
        this.calNetCalcBy = value;
      }
    }

    public Term()
    {
    }

    public Term(string name) => this.Name = name;
  }
  /// <summary>
  /// Reads payment terms from tblTerms, falling back to the module's default term.
  /// </summary>
  internal class Terms
    {
        /// <summary>
        /// Returns the named term when it exists. Otherwise it returns the default term for the
        /// module, and an empty name also yields the default.
        /// </summary>
        public static Term GetDetails(Module module, string name, ref System.Data.SqlClient.SqlConnection connection, ref System.Data.SqlClient.SqlTransaction transaction)
    {
      Term details = new Term(name);
      bool close = true;
      try
      {
        // The connection is opened here, before any branch, so the nested default lookups below
        // find it open and leave closing to this method.
        if (connection.State == System.Data.ConnectionState.Open)
          close = false;
        else
          connection.Open();
        // An empty name skips the query and goes straight to the default term.
        if (name.Length == 0)
          details = Terms.GetDefaultTerm(module, ref connection, ref transaction);
        else
        {
          System.Data.SqlClient.SqlCommand sqlCommand = new System.Data.SqlClient.SqlCommand("select * from tblTerms where strTerm = @strTerm", connection);
          sqlCommand.Parameters.AddWithValue("@strTerm", (object) name);
          if (transaction != null)
            sqlCommand.Transaction = transaction;
          using (System.Data.SqlClient.SqlDataReader sqlDataReader = sqlCommand.ExecuteReader())
          {
            details.Exists = sqlDataReader.HasRows;
            if (details.Exists)
            {
              sqlDataReader.Read();
              // Columns are read by position from select *, and each integer is cast straight to
              // its enum, so the table's column order and stored values must line up with these
              // indexes and enums.
              details.AllowedIn = (NorreLio.Classes.mEntEnums.PL_TermsAllowedIn) System.Convert.ToInt32(sqlDataReader[1]);
              details.NetDays = System.Convert.ToInt32(sqlDataReader[2]);
              details.NetCalcBy = (NorreLio.Classes.mEntEnums.PL_TermsNetCalculatedFrom) System.Convert.ToInt32(sqlDataReader[3]);
              details.SettleDiscount = System.Convert.ToDecimal(sqlDataReader[4]);
              details.SettleDays = System.Convert.ToInt32(sqlDataReader[5]);
              details.SettleCalcBy = (NorreLio.Classes.mEntEnums.PL_TermsSettleCalculatedFrom) System.Convert.ToInt32(sqlDataReader[6]);
              details.StatementCalcBy = (NorreLio.Classes.mEntEnums.PL_TermsStatementDateIs) System.Convert.ToInt32(sqlDataReader[7]);
              details.IsCOD = System.Convert.ToBoolean(sqlDataReader[8]);
              // Note the order: column 9 is the customer default and column 10 the vendor default.
              details.DefaultForCustomers = System.Convert.ToBoolean(sqlDataReader[9]);
              details.DefaultForVendors = System.Convert.ToBoolean(sqlDataReader[10]);
              details.TermType = (NorreLio.Classes.mEntEnums.PL_TermType) System.Convert.ToInt32(sqlDataReader[11]);
              details.CalNetCalcBy = (NorreLio.Classes.mEntEnums.PL_TermsCalNetCalculatedBy) System.Convert.ToInt32(sqlDataReader[12]);
              sqlDataReader.Close();
            }
          }
        }
        // Covers both a name with no matching row and a default lookup whose result has Exists
        // false; in that case the default lookup runs again.
        if (!details.Exists)
          details = Terms.GetDefaultTerm(module, ref connection, ref transaction);
      }
      catch (System.Exception ex)
      {
        details = new Term(name);
        throw ex;
      }
      finally
      {
        if (close && connection.State != System.Data.ConnectionState.Closed)
          connection.Close();
      }
      return details;
    }

    /// <summary>
    /// Finds the term flagged as default for customers (AR) or vendors (any other module), then
    /// loads it in full through GetDetails. If no term is flagged, it returns a blank Term.
    /// </summary>
    public static Term GetDefaultTerm(Module module, ref System.Data.SqlClient.SqlConnection connection, ref System.Data.SqlClient.SqlTransaction transaction)
    {
      Term defaultTerm = new Term();
      bool close = true;
      try
      {
        if (connection.State == System.Data.ConnectionState.Open)
          close = false;
        else
          connection.Open();
        // Only two fixed column names can reach the format string, so no caller text is placed
        // into the SQL.
        string str = module == Module.AR ? "bitDefCustomers" : "bitDefVendors";
        System.Data.SqlClient.SqlCommand sqlCommand = new System.Data.SqlClient.SqlCommand(string.Format("select strTerm from tblTerms where {0} = 1", (object) str), connection);
        if (transaction != null)
          sqlCommand.Transaction = transaction;
        object obj = sqlCommand.ExecuteScalar();
        // GetDetails gets a name that came from the table, so its query finds the row.
        if (obj != null)
          defaultTerm = Terms.GetDetails(module, obj.ToString(), ref connection, ref transaction);
      }
      catch (System.Exception ex)
      {
        defaultTerm = new Term();
        throw ex;
      }
      finally
      {
        if (close && connection.State != System.Data.ConnectionState.Closed)
          connection.Close();
      }
      return defaultTerm;
    }
  }
}
