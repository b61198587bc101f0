/*
 * Holds one position record sent over gRPC as a protobuf message: identifiers, integer codes,
 * quantities, prices and fees, plus two nested lists of closing-order and closed-order entries.
 * Each scalar sits in a private field behind a property, and string setters refuse null, so an
 * unset string is always the empty string. WriteTo and CalculateSize walk the same fields in
 * field-number order and both skip default values, so the size one reports must match the bytes
 * the other emits. MergeFrom(CodedInputStream) reverses WriteTo by switching on wire tags, and
 * Parser builds an empty instance and then merges the stream into it.
 */
#pragma warning disable 1591, 0612, 3021
#region Designer generated code

using pb = global::Google.Protobuf;
using pbc = global::Google.Protobuf.Collections;
using pbr = global::Google.Protobuf.Reflection;
using scg = global::System.Collections.Generic;
namespace Quanolor.ApiNext.Dist.GRPCProto {

  /// <summary>建玉情報</summary>
  public sealed class PositionInfo : pb::IMessage<PositionInfo> {
    /// <summary>
    /// One shared parser serves all callers. Its factory returns a fresh, empty PositionInfo, so
    /// every parse starts from default values before the fields read from the stream are merged in.
    /// </summary>
    private static readonly pb::MessageParser<PositionInfo> _parser = new pb::MessageParser<PositionInfo>(() => new PositionInfo());
    [global::System.Diagnostics.DebuggerNonUserCodeAttribute]
    public static pb::MessageParser<PositionInfo> Parser { get { return _parser; } }

    [global::System.Diagnostics.DebuggerNonUserCodeAttribute]
    public static pbr::MessageDescriptor Descriptor {
      // The descriptor is found by position, as index 8 in the reflection class's message list.
      // That index must stay in step with this message's place among the messages of the schema;
      // if messages are reordered there and this index is left unchanged, another message's
      // descriptor is returned.
      get { return global::Quanolor.ApiNext.Dist.GRPCProto.QuanolorApiNextDistGRPCProtoReflection.Descriptor.MessageTypes[8]; }
    }

    [global::System.Diagnostics.DebuggerNonUserCodeAttribute]
    pbr::MessageDescriptor pb::IMessage.Descriptor {
      // Explicit interface member, so code that holds only an IMessage reaches the same static
      // descriptor.
      get { return Descriptor; }
    }

    [global::System.Diagnostics.DebuggerNonUserCodeAttribute]
    public PositionInfo() {
    }

    [global::System.Diagnostics.DebuggerNonUserCodeAttribute]
    public PositionInfo(PositionInfo other) : this() {
      // Strings are immutable, so copying the reference is enough for them. Numeric fields copy by
      // value.
      positionId_ = other.positionId_;
      executionId_ = other.executionId_;
      accountType_ = other.accountType_;
      symbol_ = other.symbol_;
      exchange_ = other.exchange_;
      securityType_ = other.securityType_;
      executionDay_ = other.executionDay_;
      price_ = other.price_;
      openQty_ = other.openQty_;
      leavesQty_ = other.leavesQty_;
      holdQty_ = other.holdQty_;
      buyValue_ = other.buyValue_;
      buySell_ = other.buySell_;
      cashMargin_ = other.cashMargin_;
      marginTradeType_ = other.marginTradeType_;
      commission_ = other.commission_;
      commissionTax_ = other.commissionTax_;
      expenses_ = other.expenses_;
      expireDay_ = other.expireDay_;
      // Clone gives the new object its own lists and clones their message elements as well.
      // Adding, removing or editing entries in one object's lists therefore does not show up in
      // the other's.
      orderClosingList_ = other.orderClosingList_.Clone();
      orderClosedList_ = other.orderClosedList_.Clone();
    }

    [global::System.Diagnostics.DebuggerNonUserCodeAttribute]
    public PositionInfo Clone() {
      // Delegates to the copy constructor. Any field added to this class must also be copied
      // there, or Clone will return an object without it.
      return new PositionInfo(this);
    }

    /// <summary>Field number for the "PositionId" field.</summary>
    public const int PositionIdFieldNumber = 1;
    /// <summary>
    /// Strings start as "" rather than null. WriteTo, CalculateSize, MergeFrom and GetHashCode read
    /// .Length directly and rely on that.
    /// </summary>
    private string positionId_ = "";
    /// <summary>
    ///建玉ID
    /// </summary>
    [global::System.Diagnostics.DebuggerNonUserCodeAttribute]
    public string PositionId {
      get { return positionId_; }
      set {
        // CheckNotNull throws ArgumentNullException when given null. To clear the field, assign ""
        // instead.
        positionId_ = pb::ProtoPreconditions.CheckNotNull(value, "value");
      }
    }

    /// <summary>Field number for the "ExecutionId" field.</summary>
    public const int ExecutionIdFieldNumber = 2;
    private string executionId_ = "";
    /// <summary>
    ///約定ID
    /// </summary>
    [global::System.Diagnostics.DebuggerNonUserCodeAttribute]
    public string ExecutionId {
      get { return executionId_; }
      set {
        executionId_ = pb::ProtoPreconditions.CheckNotNull(value, "value");
      }
    }

    /// <summary>Field number for the "AccountType" field.</summary>
    public const int AccountTypeFieldNumber = 3;
    /// <summary>
    /// Zero is this field's unset value. A zero is never written to the wire, and
    /// MergeFrom(PositionInfo) never copies a zero over a non-zero value.
    /// </summary>
    private int accountType_;
    /// <summary>
    ///口座種別
    ///2:一般、4:特定、6:法人
    /// </summary>
    [global::System.Diagnostics.DebuggerNonUserCodeAttribute]
    public int AccountType {
      get { return accountType_; }
      set {
        accountType_ = value;
      }
    }

    /// <summary>Field number for the "Symbol" field.</summary>
    public const int SymbolFieldNumber = 4;
    private string symbol_ = "";
    /// <summary>
    ///銘柄コード
    /// </summary>
    [global::System.Diagnostics.DebuggerNonUserCodeAttribute]
    public string Symbol {
      get { return symbol_; }
      set {
        symbol_ = pb::ProtoPreconditions.CheckNotNull(value, "value");
      }
    }

    /// <summary>Field number for the "Exchange" field.</summary>
    public const int ExchangeFieldNumber = 5;
    private int exchange_;
    /// <summary>
    ///市場
    ///1:東証、3:名証、5:福証、6:札証
    /// </summary>
    [global::System.Diagnostics.DebuggerNonUserCodeAttribute]
    public int Exchange {
      get { return exchange_; }
      set {
        exchange_ = value;
      }
    }

    /// <summary>Field number for the "SecurityType" field.</summary>
    public const int SecurityTypeFieldNumber = 6;
    private int securityType_;
    /// <summary>
    ///商品種別
    ///1:現物株、101:日経225先物、103:（ミニ）日経225先物 など
    /// </summary>
    [global::System.Diagnostics.DebuggerNonUserCodeAttribute]
    public int SecurityType {
      get { return securityType_; }
      set {
        securityType_ = value;
      }
    }

    /// <summary>Field number for the "ExecutionDay" field.</summary>
    public const int ExecutionDayFieldNumber = 7;
    private int executionDay_;
    /// <summary>
    ///約定日
    /// </summary>
    [global::System.Diagnostics.DebuggerNonUserCodeAttribute]
    public int ExecutionDay {
      get { return executionDay_; }
      set {
        executionDay_ = value;
      }
    }

    /// <summary>Field number for the "Price" field.</summary>
    public const int PriceFieldNumber = 8;
    /// <summary>
    /// Sent as a fixed 4-byte value under tag 69 = (8 &lt;&lt; 3) | 5, where wire type 5 means
    /// fixed32. Its size is therefore constant whatever the value is.
    /// </summary>
    private float price_;
    /// <summary>
    ///約定単価
    /// </summary>
    [global::System.Diagnostics.DebuggerNonUserCodeAttribute]
    public float Price {
      get { return price_; }
      set {
        price_ = value;
      }
    }

    /// <summary>Field number for the "OpenQty" field.</summary>
    public const int OpenQtyFieldNumber = 9;
    private int openQty_;
    /// <summary>
    ///約定数
    /// </summary>
    [global::System.Diagnostics.DebuggerNonUserCodeAttribute]
    public int OpenQty {
      get { return openQty_; }
      set {
        openQty_ = value;
      }
    }

    /// <summary>Field number for the "LeavesQty" field.</summary>
    public const int LeavesQtyFieldNumber = 10;
    private int leavesQty_;
    /// <summary>
    ///残数量
    /// </summary>
    [global::System.Diagnostics.DebuggerNonUserCodeAttribute]
    public int LeavesQty {
      get { return leavesQty_; }
      set {
        leavesQty_ = value;
      }
    }

    /// <summary>Field number for the "HoldQty" field.</summary>
    public const int HoldQtyFieldNumber = 11;
    private int holdQty_;
    /// <summary>
    ///拘束数
    /// </summary>
    [global::System.Diagnostics.DebuggerNonUserCodeAttribute]
    public int HoldQty {
      get { return holdQty_; }
      set {
        holdQty_ = value;
      }
    }

    /// <summary>Field number for the "BuyValue" field.</summary>
    public const int BuyValueFieldNumber = 12;
    private int buyValue_;
    /// <summary>
    ///余力拘束金額
    /// </summary>
    [global::System.Diagnostics.DebuggerNonUserCodeAttribute]
    public int BuyValue {
      get { return buyValue_; }
      set {
        buyValue_ = value;
      }
    }

    /// <summary>Field number for the "BuySell" field.</summary>
    public const int BuySellFieldNumber = 13;
    private int buySell_;
    /// <summary>
    ///売買区分
    ///1:売、2:買
    /// </summary>
    [global::System.Diagnostics.DebuggerNonUserCodeAttribute]
    public int BuySell {
      get { return buySell_; }
      set {
        buySell_ = value;
      }
    }

    /// <summary>Field number for the "CashMargin" field.</summary>
    public const int CashMarginFieldNumber = 14;
    private int cashMargin_;
    /// <summary>
    ///現物信用区分
    ///1:現物（売却）、2:現物（購入）、3:信用（売建）、4:信用（買建）
    /// </summary>
    [global::System.Diagnostics.DebuggerNonUserCodeAttribute]
    public int CashMargin {
      get { return cashMargin_; }
      set {
        cashMargin_ = value;
      }
    }

    /// <summary>Field number for the "MarginTradeType" field.</summary>
    public const int MarginTradeTypeFieldNumber = 15;
    private int marginTradeType_;
    /// <summary>
    ///信用取引区分 ※信用取引のみ
    ///1:制度信用、2:一般信用（長期）、3:一般信用（デイトレ）
    /// </summary>
    [global::System.Diagnostics.DebuggerNonUserCodeAttribute]
    public int MarginTradeType {
      get { return marginTradeType_; }
      set {
        marginTradeType_ = value;
      }
    }

    /// <summary>Field number for the "Commission" field.</summary>
    public const int CommissionFieldNumber = 16;
    /// <summary>
    /// Field 16's tag is 133 = (16 &lt;&lt; 3) | 5. That no longer fits in seven bits, so it goes
    /// on the wire as the two varint bytes 133, 1.
    /// </summary>
    private float commission_;
    /// <summary>
    ///手数料
    /// </summary>
    [global::System.Diagnostics.DebuggerNonUserCodeAttribute]
    public float Commission {
      get { return commission_; }
      set {
        commission_ = value;
      }
    }

    /// <summary>Field number for the "CommissionTax" field.</summary>
    public const int CommissionTaxFieldNumber = 17;
    private float commissionTax_;
    /// <summary>
    ///手数料消費税
    /// </summary>
    [global::System.Diagnostics.DebuggerNonUserCodeAttribute]
    public float CommissionTax {
      get { return commissionTax_; }
      set {
        commissionTax_ = value;
      }
    }

    /// <summary>Field number for the "Expenses" field.</summary>
    public const int ExpensesFieldNumber = 18;
    private int expenses_;
    /// <summary>
    ///諸経費（国内株式以外は未使用）
    /// </summary>
    [global::System.Diagnostics.DebuggerNonUserCodeAttribute]
    public int Expenses {
      get { return expenses_; }
      set {
        expenses_ = value;
      }
    }

    /// <summary>Field number for the "ExpireDay" field.</summary>
    public const int ExpireDayFieldNumber = 19;
    private int expireDay_;
    /// <summary>
    ///期日（国内株式以外のみ）
    /// </summary>
    [global::System.Diagnostics.DebuggerNonUserCodeAttribute]
    public int ExpireDay {
      get { return expireDay_; }
      set {
        expireDay_ = value;
      }
    }

    /// <summary>Field number for the "OrderClosingList" field.</summary>
    public const int OrderClosingListFieldNumber = 20;
    /// <summary>
    /// Tag 162 = (20 &lt;&lt; 3) | 2, the length-delimited wire type. Each OrderClosingInfo entry
    /// is written as its own tagged, length-prefixed record and read back with
    /// OrderClosingInfo.Parser.
    /// </summary>
    private static readonly pb::FieldCodec<global::Quanolor.ApiNext.Dist.GRPCProto.OrderClosingInfo> _repeated_orderClosingList_codec
        = pb::FieldCodec.ForMessage(162, global::Quanolor.ApiNext.Dist.GRPCProto.OrderClosingInfo.Parser);
    /// <summary>
    /// Readonly with a get-only property: callers cannot replace the list or make it null, but they
    /// can add, remove or clear its entries through OrderClosingList.
    /// </summary>
    private readonly pbc::RepeatedField<global::Quanolor.ApiNext.Dist.GRPCProto.OrderClosingInfo> orderClosingList_ = new pbc::RepeatedField<global::Quanolor.ApiNext.Dist.GRPCProto.OrderClosingInfo>();
    /// <summary>
    ///手仕舞内容リスト
    /// </summary>
    [global::System.Diagnostics.DebuggerNonUserCodeAttribute]
    public pbc::RepeatedField<global::Quanolor.ApiNext.Dist.GRPCProto.OrderClosingInfo> OrderClosingList {
      get { return orderClosingList_; }
    }

    /// <summary>Field number for the "OrderClosedList" field.</summary>
    public const int OrderClosedListFieldNumber = 21;
    /// <summary>
    /// Tag 170 = (21 &lt;&lt; 3) | 2. Each OrderClosedInfo entry is written as a separate
    /// length-delimited record under it.
    /// </summary>
    private static readonly pb::FieldCodec<global::Quanolor.ApiNext.Dist.GRPCProto.OrderClosedInfo> _repeated_orderClosedList_codec
        = pb::FieldCodec.ForMessage(170, global::Quanolor.ApiNext.Dist.GRPCProto.OrderClosedInfo.Parser);
    private readonly pbc::RepeatedField<global::Quanolor.ApiNext.Dist.GRPCProto.OrderClosedInfo> orderClosedList_ = new pbc::RepeatedField<global::Quanolor.ApiNext.Dist.GRPCProto.OrderClosedInfo>();
    /// <summary>
    ///手仕舞された内容リスト
    /// </summary>
    [global::System.Diagnostics.DebuggerNonUserCodeAttribute]
    public pbc::RepeatedField<global::Quanolor.ApiNext.Dist.GRPCProto.OrderClosedInfo> OrderClosedList {
      get { return orderClosedList_; }
    }

    [global::System.Diagnostics.DebuggerNonUserCodeAttribute]
    public override bool Equals(object other) {
      // The `as` cast yields null for any object that is not a PositionInfo, and the typed
      // overload then returns false.
      return Equals(other as PositionInfo);
    }

    [global::System.Diagnostics.DebuggerNonUserCodeAttribute]
    public bool Equals(PositionInfo other) {
      if (ReferenceEquals(other, null)) {
        return false;
      }
      // If both refer to the same instance, the result is true without comparing any fields.
      if (ReferenceEquals(other, this)) {
        return true;
      }
      // The string != operator compares by content, ordinally, not by reference.
      if (PositionId != other.PositionId) return false;
      if (ExecutionId != other.ExecutionId) return false;
      if (AccountType != other.AccountType) return false;
      if (Symbol != other.Symbol) return false;
      if (Exchange != other.Exchange) return false;
      if (SecurityType != other.SecurityType) return false;
      if (ExecutionDay != other.ExecutionDay) return false;
      if (Price != other.Price) return false;
      if (OpenQty != other.OpenQty) return false;
      if (LeavesQty != other.LeavesQty) return false;
      if (HoldQty != other.HoldQty) return false;
      if (BuyValue != other.BuyValue) return false;
      if (BuySell != other.BuySell) return false;
      if (CashMargin != other.CashMargin) return false;
      if (MarginTradeType != other.MarginTradeType) return false;
      if (Commission != other.Commission) return false;
      if (CommissionTax != other.CommissionTax) return false;
      if (Expenses != other.Expenses) return false;
      if (ExpireDay != other.ExpireDay) return false;
      // RepeatedField.Equals compares counts and then elements pairwise in order. The same entries
      // in a different order make the two messages unequal.
      if(!orderClosingList_.Equals(other.orderClosingList_)) return false;
      if(!orderClosedList_.Equals(other.orderClosedList_)) return false;
      return true;
    }

    [global::System.Diagnostics.DebuggerNonUserCodeAttribute]
    public override int GetHashCode() {
      // Starts at 1 and XORs in the hash of each non-default field. Default fields leave the hash
      // untouched, consistent with Equals treating them as equal. The hash follows the current
      // field values, so an instance stored as a key in a hash-based collection must not be
      // changed while it is there.
      int hash = 1;
      if (PositionId.Length != 0) hash ^= PositionId.GetHashCode();
      if (ExecutionId.Length != 0) hash ^= ExecutionId.GetHashCode();
      if (AccountType != 0) hash ^= AccountType.GetHashCode();
      if (Symbol.Length != 0) hash ^= Symbol.GetHashCode();
      if (Exchange != 0) hash ^= Exchange.GetHashCode();
      if (SecurityType != 0) hash ^= SecurityType.GetHashCode();
      if (ExecutionDay != 0) hash ^= ExecutionDay.GetHashCode();
      if (Price != 0F) hash ^= Price.GetHashCode();
      if (OpenQty != 0) hash ^= OpenQty.GetHashCode();
      if (LeavesQty != 0) hash ^= LeavesQty.GetHashCode();
      if (HoldQty != 0) hash ^= HoldQty.GetHashCode();
      if (BuyValue != 0) hash ^= BuyValue.GetHashCode();
      if (BuySell != 0) hash ^= BuySell.GetHashCode();
      if (CashMargin != 0) hash ^= CashMargin.GetHashCode();
      if (MarginTradeType != 0) hash ^= MarginTradeType.GetHashCode();
      if (Commission != 0F) hash ^= Commission.GetHashCode();
      if (CommissionTax != 0F) hash ^= CommissionTax.GetHashCode();
      if (Expenses != 0) hash ^= Expenses.GetHashCode();
      if (ExpireDay != 0) hash ^= ExpireDay.GetHashCode();
      // The lists are mixed in unconditionally, even when they are empty.
      hash ^= orderClosingList_.GetHashCode();
      hash ^= orderClosedList_.GetHashCode();
      return hash;
    }

    [global::System.Diagnostics.DebuggerNonUserCodeAttribute]
    public override string ToString() {
      // Returns the message as JSON text for logs and debugging. It is not the binary form that
      // WriteTo produces.
      return pb::JsonFormatter.ToDiagnosticString(this);
    }

    [global::System.Diagnostics.DebuggerNonUserCodeAttribute]
    public void WriteTo(pb::CodedOutputStream output) {
      // Proto3 implicit presence: a field equal to its default is left out, and a reader treats
      // the missing field as that default. Tag 10 = (1 << 3) | 2 is followed by the string's
      // length and its UTF-8 bytes.
      if (PositionId.Length != 0) {
        output.WriteRawTag(10);
        output.WriteString(PositionId);
      }
      if (ExecutionId.Length != 0) {
        output.WriteRawTag(18);
        output.WriteString(ExecutionId);
      }
      if (AccountType != 0) {
        // Tag 24 = (3 << 3) | 0, the varint wire type. WriteInt32 sign-extends a negative value,
        // so it takes ten bytes on the wire.
        output.WriteRawTag(24);
        output.WriteInt32(AccountType);
      }
      if (Symbol.Length != 0) {
        output.WriteRawTag(34);
        output.WriteString(Symbol);
      }
      if (Exchange != 0) {
        output.WriteRawTag(40);
        output.WriteInt32(Exchange);
      }
      if (SecurityType != 0) {
        output.WriteRawTag(48);
        output.WriteInt32(SecurityType);
      }
      if (ExecutionDay != 0) {
        output.WriteRawTag(56);
        output.WriteInt32(ExecutionDay);
      }
      if (Price != 0F) {
        output.WriteRawTag(69);
        output.WriteFloat(Price);
      }
      if (OpenQty != 0) {
        output.WriteRawTag(72);
        output.WriteInt32(OpenQty);
      }
      if (LeavesQty != 0) {
        output.WriteRawTag(80);
        output.WriteInt32(LeavesQty);
      }
      if (HoldQty != 0) {
        output.WriteRawTag(88);
        output.WriteInt32(HoldQty);
      }
      if (BuyValue != 0) {
        output.WriteRawTag(96);
        output.WriteInt32(BuyValue);
      }
      if (BuySell != 0) {
        output.WriteRawTag(104);
        output.WriteInt32(BuySell);
      }
      if (CashMargin != 0) {
        output.WriteRawTag(112);
        output.WriteInt32(CashMargin);
      }
      if (MarginTradeType != 0) {
        output.WriteRawTag(120);
        output.WriteInt32(MarginTradeType);
      }
      if (Commission != 0F) {
        // Fields 16 to 21 have tags of 128 or more, so each needs the two-byte form. CalculateSize
        // counts 2 bytes for these tags.
        output.WriteRawTag(133, 1);
        output.WriteFloat(Commission);
      }
      if (CommissionTax != 0F) {
        output.WriteRawTag(141, 1);
        output.WriteFloat(CommissionTax);
      }
      if (Expenses != 0) {
        output.WriteRawTag(144, 1);
        output.WriteInt32(Expenses);
      }
      if (ExpireDay != 0) {
        output.WriteRawTag(152, 1);
        output.WriteInt32(ExpireDay);
      }
      // The lists go last, in field-number order. Each entry gets its tag, a length prefix and its
      // body, and an empty list writes nothing.
      orderClosingList_.WriteTo(output, _repeated_orderClosingList_codec);
      orderClosedList_.WriteTo(output, _repeated_orderClosedList_codec);
    }

    [global::System.Diagnostics.DebuggerNonUserCodeAttribute]
    public int CalculateSize() {
      // Must mirror WriteTo field for field, or a length prefix written by the caller will not
      // match the bytes. Example: with only PositionId = "P1" set, the size is 1 tag byte + 1
      // length byte + 2 UTF-8 bytes = 4.
      int size = 0;
      if (PositionId.Length != 0) {
        size += 1 + pb::CodedOutputStream.ComputeStringSize(PositionId);
      }
      if (ExecutionId.Length != 0) {
        size += 1 + pb::CodedOutputStream.ComputeStringSize(ExecutionId);
      }
      if (AccountType != 0) {
        size += 1 + pb::CodedOutputStream.ComputeInt32Size(AccountType);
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
      if (ExecutionDay != 0) {
        size += 1 + pb::CodedOutputStream.ComputeInt32Size(ExecutionDay);
      }
      if (Price != 0F) {
        // 1 tag byte plus a fixed 4 bytes for the float, whatever its value.
        size += 1 + 4;
      }
      if (OpenQty != 0) {
        size += 1 + pb::CodedOutputStream.ComputeInt32Size(OpenQty);
      }
      if (LeavesQty != 0) {
        size += 1 + pb::CodedOutputStream.ComputeInt32Size(LeavesQty);
      }
      if (HoldQty != 0) {
        size += 1 + pb::CodedOutputStream.ComputeInt32Size(HoldQty);
      }
      if (BuyValue != 0) {
        size += 1 + pb::CodedOutputStream.ComputeInt32Size(BuyValue);
      }
      if (BuySell != 0) {
        size += 1 + pb::CodedOutputStream.ComputeInt32Size(BuySell);
      }
      if (CashMargin != 0) {
        size += 1 + pb::CodedOutputStream.ComputeInt32Size(CashMargin);
      }
      if (MarginTradeType != 0) {
        size += 1 + pb::CodedOutputStream.ComputeInt32Size(MarginTradeType);
      }
      if (Commission != 0F) {
        // Field 16 has a two-byte tag, so this adds 2 + 4 = 6 bytes.
        size += 2 + 4;
      }
      if (CommissionTax != 0F) {
        size += 2 + 4;
      }
      if (Expenses != 0) {
        // Two tag bytes plus the varint length. For example, 300 needs 2 varint bytes, making 4 in
        // total.
        size += 2 + pb::CodedOutputStream.ComputeInt32Size(Expenses);
      }
      if (ExpireDay != 0) {
        size += 2 + pb::CodedOutputStream.ComputeInt32Size(ExpireDay);
      }
      // The list sizes already include each entry's tag and length prefix.
      size += orderClosingList_.CalculateSize(_repeated_orderClosingList_codec);
      size += orderClosedList_.CalculateSize(_repeated_orderClosedList_codec);
      return size;
    }

    [global::System.Diagnostics.DebuggerNonUserCodeAttribute]
    public void MergeFrom(PositionInfo other) {
      // A null source is ignored and leaves this instance unchanged.
      if (other == null) {
        return;
      }
      // Only non-default source values overwrite. Merging therefore never resets a field to "" or
      // 0; for example, with this.Exchange = 1 and other.Exchange = 0, Exchange stays 1. To clear
      // a field, set it directly.
      if (other.PositionId.Length != 0) {
        PositionId = other.PositionId;
      }
      if (other.ExecutionId.Length != 0) {
        ExecutionId = other.ExecutionId;
      }
      if (other.AccountType != 0) {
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
      if (other.ExecutionDay != 0) {
        ExecutionDay = other.ExecutionDay;
      }
      if (other.Price != 0F) {
        Price = other.Price;
      }
      if (other.OpenQty != 0) {
        OpenQty = other.OpenQty;
      }
      if (other.LeavesQty != 0) {
        LeavesQty = other.LeavesQty;
      }
      if (other.HoldQty != 0) {
        HoldQty = other.HoldQty;
      }
      if (other.BuyValue != 0) {
        BuyValue = other.BuyValue;
      }
      if (other.BuySell != 0) {
        BuySell = other.BuySell;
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
      if (other.Expenses != 0) {
        Expenses = other.Expenses;
      }
      if (other.ExpireDay != 0) {
        ExpireDay = other.ExpireDay;
      }
      // The lists are appended, not replaced. Merging the same source twice leaves its entries in
      // the list twice.
      orderClosingList_.Add(other.orderClosingList_);
      orderClosedList_.Add(other.orderClosedList_);
    }

    [global::System.Diagnostics.DebuggerNonUserCodeAttribute]
    public void MergeFrom(pb::CodedInputStream input) {
      uint tag;
      // ReadTag returns 0 at the end of the input, which ends the loop. Fields may arrive in any
      // order, and a scalar seen twice keeps the last value read.
      while ((tag = input.ReadTag()) != 0) {
        switch(tag) {
          default:
            // Tags not listed below are skipped, not rejected. These include unknown field numbers
            // and known fields sent with another wire type; for example, field 3 sent
            // length-delimited has tag 26, so its value is discarded.
            input.SkipLastField();
            break;
          case 10: {
            // Assigned through the property setter; ReadString does not return null.
            PositionId = input.ReadString();
            break;
          }
          case 18: {
            ExecutionId = input.ReadString();
            break;
          }
          case 24: {
            AccountType = input.ReadInt32();
            break;
          }
          case 34: {
            Symbol = input.ReadString();
            break;
          }
          case 40: {
            Exchange = input.ReadInt32();
            break;
          }
          case 48: {
            SecurityType = input.ReadInt32();
            break;
          }
          case 56: {
            ExecutionDay = input.ReadInt32();
            break;
          }
          case 69: {
            // Reads the 4 fixed bytes that follow tag 69.
            Price = input.ReadFloat();
            break;
          }
          case 72: {
            OpenQty = input.ReadInt32();
            break;
          }
          case 80: {
            LeavesQty = input.ReadInt32();
            break;
          }
          case 88: {
            HoldQty = input.ReadInt32();
            break;
          }
          case 96: {
            BuyValue = input.ReadInt32();
            break;
          }
          case 104: {
            BuySell = input.ReadInt32();
            break;
          }
          case 112: {
            CashMargin = input.ReadInt32();
            break;
          }
          case 120: {
            MarginTradeType = input.ReadInt32();
            break;
          }
          // 133 is the decoded tag value, not a single byte. ReadTag rebuilds it from the two
          // bytes 133, 1 as 5 + 1 × 128 = 133.
          case 133: {
            Commission = input.ReadFloat();
            break;
          }
          case 141: {
            CommissionTax = input.ReadFloat();
            break;
          }
          case 144: {
            Expenses = input.ReadInt32();
            break;
          }
          case 152: {
            ExpireDay = input.ReadInt32();
            break;
          }
          case 162: {
            // Appends the entries read from the stream to the list instead of replacing it, so a
            // stream that splits entries across several places ends with all of them in the order
            // they arrived.
            orderClosingList_.AddEntriesFrom(input, _repeated_orderClosingList_codec);
            break;
          }
          case 170: {
            // Same append rule as the closing list. Entries already in orderClosedList_ before the
            // merge are kept ahead of the new ones.
            orderClosedList_.AddEntriesFrom(input, _repeated_orderClosedList_codec);
            break;
          }
        }
      }
    }

  }

}

#endregion Designer generated code
