/*
 * Holds one execution record as a protobuf message of seventeen scalar fields (five strings, nine
 * int32 values and three floats) and converts it to and from the protobuf binary wire format.
 * Parsing goes through the static Parser, which creates an empty instance and fills it with
 * MergeFrom(CodedInputStream). Output goes through CalculateSize and WriteTo, which must agree on
 * every byte. Each field follows proto3 rules: an empty string or a zero number is the default, is
 * never written, and is never copied by MergeFrom(ExecutionInfo). Equality, hashing, Clone and the
 * copy constructor all cover the same seventeen fields, so a new field has to be added to each of
 * them.
 */
#pragma warning disable 1591, 0612, 3021
#region Designer generated code

using pb = global::Google.Protobuf;
using pbc = global::Google.Protobuf.Collections;
using pbr = global::Google.Protobuf.Reflection;
using scg = global::System.Collections.Generic;
namespace Quanolor.ApiNext.Dist.GRPCProto {

  /// <summary>
  /// 約定結果情報
  /// </summary>
  public sealed partial class ExecutionInfo : pb::IMessage<ExecutionInfo> {
    /// <summary>
    /// Field numbers are part of the wire format. Each one is shifted left by three bits and
    /// combined with a wire type to form the tag bytes used in WriteTo and MergeFrom, so changing a
    /// number breaks compatibility with data encoded under the old one.
    /// </summary>
    public const int ExecutionIdFieldNumber = 1;
    /// <summary>
    /// Strings start as empty rather than null. WriteTo, CalculateSize, GetHashCode and MergeFrom
    /// read .Length on them without a null check.
    /// </summary>
    private string executionId_ = "";
    /// <summary>
    /// The setter throws ArgumentNullException through CheckNotNull when given null. To clear the
    /// field, assign an empty string, which is also the value left off the wire.
    /// </summary>
    [global::System.Diagnostics.DebuggerNonUserCodeAttribute]
    public string ExecutionId {
      get { return executionId_; }
      set {
        executionId_ = pb::ProtoPreconditions.CheckNotNull(value, "value");
      }
    }

    public const int OrderIdFieldNumber = 2;
    private string orderId_ = "";
    [global::System.Diagnostics.DebuggerNonUserCodeAttribute]
    public string OrderId {
      get { return orderId_; }
      set {
        orderId_ = pb::ProtoPreconditions.CheckNotNull(value, "value");
      }
    }

    public const int AccountFieldNumber = 3;
    private string account_ = "";
    [global::System.Diagnostics.DebuggerNonUserCodeAttribute]
    public string Account {
      get { return account_; }
      set {
        account_ = pb::ProtoPreconditions.CheckNotNull(value, "value");
      }
    }

    public const int AccountTypeFieldNumber = 4;
    private string accountType_ = "";
    [global::System.Diagnostics.DebuggerNonUserCodeAttribute]
    public string AccountType {
      get { return accountType_; }
      set {
        accountType_ = pb::ProtoPreconditions.CheckNotNull(value, "value");
      }
    }

    public const int SymbolFieldNumber = 5;
    private string symbol_ = "";
    [global::System.Diagnostics.DebuggerNonUserCodeAttribute]
    public string Symbol {
      get { return symbol_; }
      set {
        symbol_ = pb::ProtoPreconditions.CheckNotNull(value, "value");
      }
    }

    public const int ExchangeFieldNumber = 6;
    /// <summary>
    /// Integer fields are plain int32 with no range check, so any value is stored, and zero counts
    /// as unset and is omitted by WriteTo.
    /// </summary>
    private int exchange_;
    [global::System.Diagnostics.DebuggerNonUserCodeAttribute]
    public int Exchange {
      get { return exchange_; }
      set {
        exchange_ = value;
      }
    }

    public const int SecurityTypeFieldNumber = 7;
    private int securityType_;
    [global::System.Diagnostics.DebuggerNonUserCodeAttribute]
    public int SecurityType {
      get { return securityType_; }
      set {
        securityType_ = value;
      }
    }

    public const int SystemDayFieldNumber = 8;
    private int systemDay_;
    [global::System.Diagnostics.DebuggerNonUserCodeAttribute]
    public int SystemDay {
      get { return systemDay_; }
      set {
        systemDay_ = value;
      }
    }

    public const int ExecutionDayFieldNumber = 9;
    private int executionDay_;
    [global::System.Diagnostics.DebuggerNonUserCodeAttribute]
    public int ExecutionDay {
      get { return executionDay_; }
      set {
        executionDay_ = value;
      }
    }

    public const int PriceFieldNumber = 10;
    private float price_;
    /// <summary>
    /// Price is a single-precision float, so it keeps about seven significant digits. It is always
    /// sent as a fixed four-byte value rather than a varint.
    /// </summary>
    [global::System.Diagnostics.DebuggerNonUserCodeAttribute]
    public float Price {
      get { return price_; }
      set {
        price_ = value;
      }
    }

    public const int QtyFieldNumber = 11;
    private int qty_;
    [global::System.Diagnostics.DebuggerNonUserCodeAttribute]
    public int Qty {
      get { return qty_; }
      set {
        qty_ = value;
      }
    }

    public const int SideFieldNumber = 12;
    private int side_;
    [global::System.Diagnostics.DebuggerNonUserCodeAttribute]
    public int Side {
      get { return side_; }
      set {
        side_ = value;
      }
    }

    public const int CashMarginFieldNumber = 13;
    private int cashMargin_;
    [global::System.Diagnostics.DebuggerNonUserCodeAttribute]
    public int CashMargin {
      get { return cashMargin_; }
      set {
        cashMargin_ = value;
      }
    }

    public const int MarginTradeTypeFieldNumber = 14;
    private int marginTradeType_;
    [global::System.Diagnostics.DebuggerNonUserCodeAttribute]
    public int MarginTradeType {
      get { return marginTradeType_; }
      set {
        marginTradeType_ = value;
      }
    }

    public const int CommissionFieldNumber = 15;
    private float commission_;
    [global::System.Diagnostics.DebuggerNonUserCodeAttribute]
    public float Commission {
      get { return commission_; }
      set {
        commission_ = value;
      }
    }

    public const int CommissionTaxFieldNumber = 16;
    private float commissionTax_;
    [global::System.Diagnostics.DebuggerNonUserCodeAttribute]
    public float CommissionTax {
      get { return commissionTax_; }
      set {
        commissionTax_ = value;
      }
    }

    /// <summary>
    /// Field 17 and field 16 are the only fields here numbered above 15, so their tags need two
    /// varint bytes instead of one.
    /// </summary>
    public const int SeqNumFieldNumber = 17;
    private int seqNum_;
    [global::System.Diagnostics.DebuggerNonUserCodeAttribute]
    public int SeqNum {
      get { return seqNum_; }
      set {
        seqNum_ = value;
      }
    }

    /// <summary>
    /// Each parse call on this parser gets a fresh instance from the factory in _parser and fills
    /// it with MergeFrom(CodedInputStream).
    /// </summary>
    [global::System.Diagnostics.DebuggerNonUserCodeAttribute]
    public static pb::MessageParser<ExecutionInfo> Parser { get { return _parser; } }

    [global::System.Diagnostics.DebuggerNonUserCodeAttribute]
    public static pbr::MessageDescriptor Descriptor {
      // Index 9 selects the tenth message type in the file descriptor held by
      // QuanolorApiNextDistGRPCProtoReflection. The lookup is positional, so it depends on the
      // order of messages in that descriptor.
      get { return QuanolorApiNextDistGRPCProtoReflection.Descriptor.MessageTypes[9]; }
    }

    [global::System.Diagnostics.DebuggerNonUserCodeAttribute]
    pbr::MessageDescriptor pb::IMessage.Descriptor {
      get { return Descriptor; }
    }

    private static readonly pb::MessageParser<ExecutionInfo> _parser = new pb::MessageParser<ExecutionInfo>(() => new ExecutionInfo());

    /// <summary>
    /// A new instance has every field at its default: empty strings and zeros.
    /// </summary>
    [global::System.Diagnostics.DebuggerNonUserCodeAttribute]
    public ExecutionInfo() {
    }

    /// <summary>
    /// Assigns the backing fields directly, so the setters' null checks are skipped. The source
    /// already holds non-null strings.
    /// </summary>
    [global::System.Diagnostics.DebuggerNonUserCodeAttribute]
    public ExecutionInfo(ExecutionInfo other) : this() {
      executionId_ = other.executionId_;
      orderId_ = other.orderId_;
      account_ = other.account_;
      accountType_ = other.accountType_;
      symbol_ = other.symbol_;
      exchange_ = other.exchange_;
      securityType_ = other.securityType_;
      systemDay_ = other.systemDay_;
      executionDay_ = other.executionDay_;
      price_ = other.price_;
      qty_ = other.qty_;
      side_ = other.side_;
      cashMargin_ = other.cashMargin_;
      marginTradeType_ = other.marginTradeType_;
      commission_ = other.commission_;
      commissionTax_ = other.commissionTax_;
      seqNum_ = other.seqNum_;
    }

    /// <summary>
    /// The copy shares the string references, which is harmless because .NET strings are immutable.
    /// Later changes to either object do not affect the other.
    /// </summary>
    [global::System.Diagnostics.DebuggerNonUserCodeAttribute]
    public ExecutionInfo Clone() {
      return new ExecutionInfo(this);
    }

    [global::System.Diagnostics.DebuggerNonUserCodeAttribute]
    public override bool Equals(object other) {
      return Equals(other as ExecutionInfo);
    }

    /// <summary>
    /// After the null and same-reference shortcuts, all seventeen fields are compared by value.
    /// Strings compare ordinally, and floats compare with ==, so 0F and -0F count as equal while a
    /// NaN never equals anything.
    /// </summary>
    [global::System.Diagnostics.DebuggerNonUserCodeAttribute]
    public bool Equals(ExecutionInfo other) {
      if (ReferenceEquals(other, null)) {
        return false;
      }
      if (ReferenceEquals(other, this)) {
        return true;
      }
      if (ExecutionId != other.ExecutionId) return false;
      if (OrderId != other.OrderId) return false;
      if (Account != other.Account) return false;
      if (AccountType != other.AccountType) return false;
      if (Symbol != other.Symbol) return false;
      if (Exchange != other.Exchange) return false;
      if (SecurityType != other.SecurityType) return false;
      if (SystemDay != other.SystemDay) return false;
      if (ExecutionDay != other.ExecutionDay) return false;
      if (Price != other.Price) return false;
      if (Qty != other.Qty) return false;
      if (Side != other.Side) return false;
      if (CashMargin != other.CashMargin) return false;
      if (MarginTradeType != other.MarginTradeType) return false;
      if (Commission != other.Commission) return false;
      if (CommissionTax != other.CommissionTax) return false;
      if (SeqNum != other.SeqNum) return false;
      return true;
    }

    /// <summary>
    /// Starts at 1 and XORs in the hash of each non-default field, so an all-default message hashes
    /// to 1. Skipping defaults matches Equals, so equal messages give equal hashes; for example,
    /// -0F is skipped here just as Equals treats it like 0F.
    /// </summary>
    [global::System.Diagnostics.DebuggerNonUserCodeAttribute]
    public override int GetHashCode() {
      int hash = 1;
      if (ExecutionId.Length != 0) hash ^= ExecutionId.GetHashCode();
      if (OrderId.Length != 0) hash ^= OrderId.GetHashCode();
      if (Account.Length != 0) hash ^= Account.GetHashCode();
      if (AccountType.Length != 0) hash ^= AccountType.GetHashCode();
      if (Symbol.Length != 0) hash ^= Symbol.GetHashCode();
      if (Exchange != 0) hash ^= Exchange.GetHashCode();
      if (SecurityType != 0) hash ^= SecurityType.GetHashCode();
      if (SystemDay != 0) hash ^= SystemDay.GetHashCode();
      if (ExecutionDay != 0) hash ^= ExecutionDay.GetHashCode();
      if (Price != 0F) hash ^= Price.GetHashCode();
      if (Qty != 0) hash ^= Qty.GetHashCode();
      if (Side != 0) hash ^= Side.GetHashCode();
      if (CashMargin != 0) hash ^= CashMargin.GetHashCode();
      if (MarginTradeType != 0) hash ^= MarginTradeType.GetHashCode();
      if (Commission != 0F) hash ^= Commission.GetHashCode();
      if (CommissionTax != 0F) hash ^= CommissionTax.GetHashCode();
      if (SeqNum != 0) hash ^= SeqNum.GetHashCode();
      return hash;
    }

    /// <summary>
    /// Renders the message as JSON through the protobuf diagnostic formatter, for logs and
    /// debugging.
    /// </summary>
    [global::System.Diagnostics.DebuggerNonUserCodeAttribute]
    public override string ToString() {
      return pb::JsonFormatter.ToDiagnosticString(this);
    }

    /// <summary>
    /// Writes fields in ascending field-number order, each as its tag followed by the value, and
    /// leaves out every field still at its default.
    /// </summary>
    [global::System.Diagnostics.DebuggerNonUserCodeAttribute]
    public void WriteTo(pb::CodedOutputStream output) {
      if (ExecutionId.Length != 0) {
        // Tag 10 is field 1 times 8 plus wire type 2, which marks a length-delimited string. The
        // other string tags follow the same rule; for example, Symbol uses 5·8 + 2 = 42.
        output.WriteRawTag(10);
        output.WriteString(ExecutionId);
      }
      if (OrderId.Length != 0) {
        output.WriteRawTag(18);
        output.WriteString(OrderId);
      }
      if (Account.Length != 0) {
        output.WriteRawTag(26);
        output.WriteString(Account);
      }
      if (AccountType.Length != 0) {
        output.WriteRawTag(34);
        output.WriteString(AccountType);
      }
      if (Symbol.Length != 0) {
        output.WriteRawTag(42);
        output.WriteString(Symbol);
      }
      if (Exchange != 0) {
        // Tag 48 is field 6 times 8 plus wire type 0, which marks a varint. WriteInt32 encodes a
        // negative value as a ten-byte varint.
        output.WriteRawTag(48);
        output.WriteInt32(Exchange);
      }
      if (SecurityType != 0) {
        output.WriteRawTag(56);
        output.WriteInt32(SecurityType);
      }
      if (SystemDay != 0) {
        output.WriteRawTag(64);
        output.WriteInt32(SystemDay);
      }
      if (ExecutionDay != 0) {
        output.WriteRawTag(72);
        output.WriteInt32(ExecutionDay);
      }
      if (Price != 0F) {
        // Tag 85 is 10·8 + 5, where wire type 5 marks a fixed 32-bit value, here the float.
        output.WriteRawTag(85);
        output.WriteFloat(Price);
      }
      if (Qty != 0) {
        output.WriteRawTag(88);
        output.WriteInt32(Qty);
      }
      if (Side != 0) {
        output.WriteRawTag(96);
        output.WriteInt32(Side);
      }
      if (CashMargin != 0) {
        output.WriteRawTag(104);
        output.WriteInt32(CashMargin);
      }
      if (MarginTradeType != 0) {
        output.WriteRawTag(112);
        output.WriteInt32(MarginTradeType);
      }
      if (Commission != 0F) {
        output.WriteRawTag(125);
        output.WriteFloat(Commission);
      }
      if (CommissionTax != 0F) {
        // Field 16 gives the tag 16·8 + 5 = 133, which needs two varint bytes. The first byte is
        // 133 (the low seven bits, 5, plus the continuation bit), followed by 1.
        output.WriteRawTag(133, 1);
        output.WriteFloat(CommissionTax);
      }
      if (SeqNum != 0) {
        // Likewise, 17·8 + 0 = 136 encodes as the bytes 136 (low bits 8 plus the continuation bit)
        // and 1.
        output.WriteRawTag(136, 1);
        output.WriteInt32(SeqNum);
      }
    }

    /// <summary>
    /// Returns the exact byte count that WriteTo produces, adding tag bytes plus value bytes for
    /// each non-default field. The two methods must change together, or length-prefixed output will
    /// be cut short or padded.
    /// </summary>
    [global::System.Diagnostics.DebuggerNonUserCodeAttribute]
    public int CalculateSize() {
      int size = 0;
      if (ExecutionId.Length != 0) {
        // ComputeStringSize counts the UTF-8 length prefix plus the bytes. For example, a
        // three-character ASCII string costs 1 tag byte + 1 length byte + 3 data bytes = 5.
        size += 1 + pb::CodedOutputStream.ComputeStringSize(ExecutionId);
      }
      if (OrderId.Length != 0) {
        size += 1 + pb::CodedOutputStream.ComputeStringSize(OrderId);
      }
      if (Account.Length != 0) {
        size += 1 + pb::CodedOutputStream.ComputeStringSize(Account);
      }
      if (AccountType.Length != 0) {
        size += 1 + pb::CodedOutputStream.ComputeStringSize(AccountType);
      }
      if (Symbol.Length != 0) {
        size += 1 + pb::CodedOutputStream.ComputeStringSize(Symbol);
      }
      if (Exchange != 0) {
        size += 1 + pb::CodedOutputStream.ComputeInt32Size(Exchange);
      }
      if (SecurityType != 0) {
        size += 1 + pb::CodedOutputStream.ComputeInt32Size(SecurityType);
      }
      if (SystemDay != 0) {
        size += 1 + pb::CodedOutputStream.ComputeInt32Size(SystemDay);
      }
      if (ExecutionDay != 0) {
        size += 1 + pb::CodedOutputStream.ComputeInt32Size(ExecutionDay);
      }
      if (Price != 0F) {
        // A float is always 4 bytes on the wire, so only the one-byte tag is added, and the value
        // itself never affects the size.
        size += 1 + 4;
      }
      if (Qty != 0) {
        // Example: Qty 100 costs 1 tag byte + 1 varint byte = 2, Qty 300 needs a two-byte varint
        // and costs 3, and a negative Qty costs 1 + 10.
        size += 1 + pb::CodedOutputStream.ComputeInt32Size(Qty);
      }
      if (Side != 0) {
        size += 1 + pb::CodedOutputStream.ComputeInt32Size(Side);
      }
      if (CashMargin != 0) {
        size += 1 + pb::CodedOutputStream.ComputeInt32Size(CashMargin);
      }
      if (MarginTradeType != 0) {
        size += 1 + pb::CodedOutputStream.ComputeInt32Size(MarginTradeType);
      }
      if (Commission != 0F) {
        size += 1 + 4;
      }
      if (CommissionTax != 0F) {
        // Fields 16 and 17 carry the two-byte tags seen in WriteTo, hence 2 rather than 1.
        size += 2 + 4;
      }
      if (SeqNum != 0) {
        size += 2 + pb::CodedOutputStream.ComputeInt32Size(SeqNum);
      }
      return size;
    }

    /// <summary>
    /// Overwrites this instance's fields with each non-default field of other and keeps the rest. A
    /// null other changes nothing. Because defaults are skipped, merging cannot reset a field to
    /// zero or empty; only direct assignment does that.
    /// </summary>
    [global::System.Diagnostics.DebuggerNonUserCodeAttribute]
    public void MergeFrom(ExecutionInfo other) {
      if (other == null) {
        return;
      }
      if (other.ExecutionId.Length != 0) {
        ExecutionId = other.ExecutionId;
      }
      if (other.OrderId.Length != 0) {
        OrderId = other.OrderId;
      }
      if (other.Account.Length != 0) {
        Account = other.Account;
      }
      if (other.AccountType.Length != 0) {
        AccountType = other.AccountType;
      }
      if (other.Symbol.Length != 0) {
        Symbol = other.Symbol;
      }
      if (other.Exchange != 0) {
        Exchange = other.Exchange;
      }
      if (other.SecurityType != 0) {
        SecurityType = other.SecurityType;
      }
      if (other.SystemDay != 0) {
        SystemDay = other.SystemDay;
      }
      if (other.ExecutionDay != 0) {
        ExecutionDay = other.ExecutionDay;
      }
      if (other.Price != 0F) {
        Price = other.Price;
      }
      if (other.Qty != 0) {
        Qty = other.Qty;
      }
      if (other.Side != 0) {
        Side = other.Side;
      }
      if (other.CashMargin != 0) {
        CashMargin = other.CashMargin;
      }
      if (other.MarginTradeType != 0) {
        MarginTradeType = other.MarginTradeType;
      }
      if (other.Commission != 0F) {
        Commission = other.Commission;
      }
      if (other.CommissionTax != 0F) {
        CommissionTax = other.CommissionTax;
      }
      if (other.SeqNum != 0) {
        SeqNum = other.SeqNum;
      }
    }

    /// <summary>
    /// Reads tags until ReadTag returns 0 at the end of input and dispatches on the full tag value.
    /// A known field number that arrives with an unexpected wire type therefore falls into default.
    /// When a field appears twice, the last value wins. Fields missing from the input keep whatever
    /// this instance already held.
    /// </summary>
    [global::System.Diagnostics.DebuggerNonUserCodeAttribute]
    public void MergeFrom(pb::CodedInputStream input) {
      uint tag;
      while ((tag = input.ReadTag()) != 0) {
        switch(tag) {
          default:
            // Unrecognised tags are skipped and not stored, so writing the message out again drops
            // any field this class does not declare.
            input.SkipLastField();
            break;
          case 10: {
            ExecutionId = input.ReadString();
            break;
          }
          case 18: {
            OrderId = input.ReadString();
            break;
          }
          case 26: {
            Account = input.ReadString();
            break;
          }
          case 34: {
            AccountType = input.ReadString();
            break;
          }
          case 42: {
            Symbol = input.ReadString();
            break;
          }
          case 48: {
            Exchange = input.ReadInt32();
            break;
          }
          case 56: {
            SecurityType = input.ReadInt32();
            break;
          }
          case 64: {
            SystemDay = input.ReadInt32();
            break;
          }
          case 72: {
            ExecutionDay = input.ReadInt32();
            break;
          }
          case 85: {
            Price = input.ReadFloat();
            break;
          }
          case 88: {
            Qty = input.ReadInt32();
            break;
          }
          case 96: {
            Side = input.ReadInt32();
            break;
          }
          case 104: {
            CashMargin = input.ReadInt32();
            break;
          }
          case 112: {
            MarginTradeType = input.ReadInt32();
            break;
          }
          case 125: {
            Commission = input.ReadFloat();
            break;
          }
          // ReadTag returns the decoded varint, and the bytes 133, 1 decode to 5 + 1·128 = 133,
          // which is field 16 with wire type 5. Case 136 decodes the same way to field 17.
          case 133: {
            CommissionTax = input.ReadFloat();
            break;
          }
          case 136: {
            SeqNum = input.ReadInt32();
            break;
          }
        }
      }
    }
  }
}
#endregion
