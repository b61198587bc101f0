/*
 * Holds one order record as a protobuf message, with string, integer, long, float and bool fields
 * plus a repeated list of OrderDetailInfo messages, and converts it to and from the protobuf
 * binary wire format. Parsing goes through the static Parser, which creates an empty instance and
 * fills it with MergeFrom(CodedInputStream); writing goes through WriteTo, and CalculateSize must
 * report exactly the byte count WriteTo produces. Fields that hold their default (zero, false or
 * an empty string) are skipped when writing, hashing and merging, so a default value and an unset
 * field look the same. The static codec for the detail list is the one place its tag is defined,
 * and the writer, the size count and the reader all use it.
 */
#pragma warning disable 1591, 0612, 3021
#region Designer generated code

using pb = global::Google.Protobuf;
using pbc = global::Google.Protobuf.Collections;
using pbr = global::Google.Protobuf.Reflection;
using scg = global::System.Collections.Generic;
namespace Quanolor.ApiNext.Dist.GRPCProto {

  #region Messages
  /// <summary>
  ///注文情報
  /// </summary>
  public sealed partial class OrderInfo : pb::IMessage<OrderInfo> {
    /// <summary>
    /// One shared parser for the type; its factory supplies an empty OrderInfo, which the parser
    /// then fills from the input by calling MergeFrom on it.
    /// </summary>
    private static readonly pb::MessageParser<OrderInfo> _parser = new pb::MessageParser<OrderInfo>(() => new OrderInfo());
    [global::System.Diagnostics.DebuggerNonUserCodeAttribute]
    public static pb::MessageParser<OrderInfo> Parser { get { return _parser; } }

    [global::System.Diagnostics.DebuggerNonUserCodeAttribute]
    public static pbr::MessageDescriptor Descriptor {
      // Takes the entry at position 13 of the reflection class's message list as this type's
      // descriptor; reflection-based code such as ToString's JSON formatting reads field names
      // through it, so that position has to hold this message.
      get { return global::Quanolor.ApiNext.Dist.GRPCProto.QuanolorApiNextDistGRPCProtoReflection.Descriptor.MessageTypes[13]; }
    }
    [global::System.Diagnostics.DebuggerNonUserCodeAttribute]
    pbr::MessageDescriptor pb::IMessage.Descriptor {
      get { return Descriptor; }
    }

    [global::System.Diagnostics.DebuggerNonUserCodeAttribute]
    public OrderInfo() {
    }
    [global::System.Diagnostics.DebuggerNonUserCodeAttribute]
    public OrderInfo(OrderInfo other) : this() {
      orderId_ = other.orderId_;
      branch_ = other.branch_;
      account_ = other.account_;
      systemDay_ = other.systemDay_;
      state_ = other.state_;
      recvTime_ = other.recvTime_;
      symbol_ = other.symbol_;
      exchange_ = other.exchange_;
      secutiryType_ = other.secutiryType_;
      frontOrdType_ = other.frontOrdType_;
      ordType_ = other.ordType_;
      timeInForce_ = other.timeInForce_;
      recvPrice_ = other.recvPrice_;
      price_ = other.price_;
      priceType_ = other.priceType_;
      recvQty_ = other.recvQty_;
      orderQty_ = other.orderQty_;
      cumQty_ = other.cumQty_;
      cumValue_ = other.cumValue_;
      cxlQty_ = other.cxlQty_;
      leavesQty_ = other.leavesQty_;
      side_ = other.side_;
      cashMargin_ = other.cashMargin_;
      marginTradeType_ = other.marginTradeType_;
      derivType_ = other.derivType_;
      expireDay_ = other.expireDay_;
      isAdjustedPrice_ = other.isAdjustedPrice_;
      seqNum_ = other.seqNum_;
      updSeqNum_ = other.updSeqNum_;
      orderDetails_ = other.orderDetails_.Clone();
    }

    [global::System.Diagnostics.DebuggerNonUserCodeAttribute]
    public OrderInfo Clone() {
      return new OrderInfo(this);
    }

    /// <summary>Field number for the "OrderId" field.</summary>
    public const int OrderIdFieldNumber = 1;
    /// <summary>
    /// Starts as an empty string rather than null, and the setter refuses null, so the Length
    /// checks in GetHashCode, WriteTo, CalculateSize and MergeFrom can rely on a non-null value for
    /// every string field.
    /// </summary>
    private string orderId_ = "";
    [global::System.Diagnostics.DebuggerNonUserCodeAttribute]
    public string OrderId {
      get { return orderId_; }
      set {
        // CheckNotNull throws ArgumentNullException on null instead of storing it; to clear the
        // field, assign an empty string, which also leaves it off the wire.
        orderId_ = pb::ProtoPreconditions.CheckNotNull(value, "value");
      }
    }

    /// <summary>Field number for the "Branch" field.</summary>
    public const int BranchFieldNumber = 2;
    private string branch_ = "";
    [global::System.Diagnostics.DebuggerNonUserCodeAttribute]
    public string Branch {
      get { return branch_; }
      set {
        branch_ = pb::ProtoPreconditions.CheckNotNull(value, "value");
      }
    }

    /// <summary>Field number for the "Account" field.</summary>
    public const int AccountFieldNumber = 3;
    private string account_ = "";
    [global::System.Diagnostics.DebuggerNonUserCodeAttribute]
    public string Account {
      get { return account_; }
      set {
        account_ = pb::ProtoPreconditions.CheckNotNull(value, "value");
      }
    }

    /// <summary>Field number for the "SystemDay" field.</summary>
    public const int SystemDayFieldNumber = 4;
    /// <summary>
    /// Integer fields default to 0, and 0 is never written, so a reader cannot tell an explicit 0
    /// from a field that was never set.
    /// </summary>
    private int systemDay_;
    [global::System.Diagnostics.DebuggerNonUserCodeAttribute]
    public int SystemDay {
      get { return systemDay_; }
      set {
        systemDay_ = value;
      }
    }

    /// <summary>Field number for the "State" field.</summary>
    public const int StateFieldNumber = 5;
    private int state_;
    /// <summary>
    ///FESTA由来注文状態
    /// </summary>
    [global::System.Diagnostics.DebuggerNonUserCodeAttribute]
    public int State {
      get { return state_; }
      set {
        state_ = value;
      }
    }

    /// <summary>Field number for the "RecvTime" field.</summary>
    public const int RecvTimeFieldNumber = 6;
    /// <summary>
    /// Sent as a 64-bit varint under tag 48, that is (6 &lt;&lt; 3) | 0.
    /// </summary>
    private long recvTime_;
    /// <summary>
    ///受付日時
    /// </summary>
    [global::System.Diagnostics.DebuggerNonUserCodeAttribute]
    public long RecvTime {
      get { return recvTime_; }
      set {
        recvTime_ = value;
      }
    }

    /// <summary>Field number for the "Symbol" field.</summary>
    public const int SymbolFieldNumber = 7;
    private string symbol_ = "";
    [global::System.Diagnostics.DebuggerNonUserCodeAttribute]
    public string Symbol {
      get { return symbol_; }
      set {
        symbol_ = pb::ProtoPreconditions.CheckNotNull(value, "value");
      }
    }

    /// <summary>Field number for the "Exchange" field.</summary>
    public const int ExchangeFieldNumber = 8;
    private int exchange_;
    /// <summary>
    ///取引所
    /// </summary>
    [global::System.Diagnostics.DebuggerNonUserCodeAttribute]
    public int Exchange {
      get { return exchange_; }
      set {
        exchange_ = value;
      }
    }

    /// <summary>Field number for the "SecutiryType" field.</summary>
    public const int SecutiryTypeFieldNumber = 9;
    private int secutiryType_;
    /// <summary>
    ///商品種別
    /// </summary>
    [global::System.Diagnostics.DebuggerNonUserCodeAttribute]
    public int SecutiryType {
      get { return secutiryType_; }
      set {
        secutiryType_ = value;
      }
    }

    /// <summary>Field number for the "FrontOrdType" field.</summary>
    public const int FrontOrdTypeFieldNumber = 10;
    private int frontOrdType_;
    /// <summary>
    ///執行条件
    /// </summary>
    [global::System.Diagnostics.DebuggerNonUserCodeAttribute]
    public int FrontOrdType {
      get { return frontOrdType_; }
      set {
        frontOrdType_ = value;
      }
    }

    /// <summary>Field number for the "OrdType" field.</summary>
    public const int OrdTypeFieldNumber = 12;
    /// <summary>
    /// The field number is 12, so its varint tag is (12 &lt;&lt; 3) | 0 = 96, the value WriteTo
    /// writes and MergeFrom matches.
    /// </summary>
    private int ordType_;
    /// <summary>
    ///注文区分制御
    ///執行条件詳細
    /// </summary>
    [global::System.Diagnostics.DebuggerNonUserCodeAttribute]
    public int OrdType {
      get { return ordType_; }
      set {
        ordType_ = value;
      }
    }

    /// <summary>Field number for the "TimeInForce" field.</summary>
    public const int TimeInForceFieldNumber = 13;
    private int timeInForce_;
    /// <summary>
    ///有効期限条件
    /// </summary>
    [global::System.Diagnostics.DebuggerNonUserCodeAttribute]
    public int TimeInForce {
      get { return timeInForce_; }
      set {
        timeInForce_ = value;
      }
    }

    /// <summary>Field number for the "RecvPrice" field.</summary>
    public const int RecvPriceFieldNumber = 14;
    /// <summary>
    /// A 32-bit float, sent as four fixed bytes under wire type 5 rather than as a varint.
    /// </summary>
    private float recvPrice_;
    /// <summary>
    ///受注価格
    /// </summary>
    [global::System.Diagnostics.DebuggerNonUserCodeAttribute]
    public float RecvPrice {
      get { return recvPrice_; }
      set {
        recvPrice_ = value;
      }
    }

    /// <summary>Field number for the "Price" field.</summary>
    public const int PriceFieldNumber = 15;
    private float price_;
    /// <summary>
    ///有効価格
    /// </summary>
    [global::System.Diagnostics.DebuggerNonUserCodeAttribute]
    public float Price {
      get { return price_; }
      set {
        price_ = value;
      }
    }

    /// <summary>Field number for the "PriceType" field.</summary>
    public const int PriceTypeFieldNumber = 16;
    private int priceType_;
    /// <summary>
    ///注文価格区分
    /// </summary>
    [global::System.Diagnostics.DebuggerNonUserCodeAttribute]
    public int PriceType {
      get { return priceType_; }
      set {
        priceType_ = value;
      }
    }

    /// <summary>Field number for the "RecvQty" field.</summary>
    public const int RecvQtyFieldNumber = 17;
    private int recvQty_;
    /// <summary>
    ///受注数量
    /// </summary>
    [global::System.Diagnostics.DebuggerNonUserCodeAttribute]
    public int RecvQty {
      get { return recvQty_; }
      set {
        recvQty_ = value;
      }
    }

    /// <summary>Field number for the "OrderQty" field.</summary>
    public const int OrderQtyFieldNumber = 18;
    private int orderQty_;
    /// <summary>
    ///注文数量
    /// </summary>
    [global::System.Diagnostics.DebuggerNonUserCodeAttribute]
    public int OrderQty {
      get { return orderQty_; }
      set {
        orderQty_ = value;
      }
    }

    /// <summary>Field number for the "CumQty" field.</summary>
    public const int CumQtyFieldNumber = 19;
    private int cumQty_;
    /// <summary>
    ///約定数量
    /// </summary>
    [global::System.Diagnostics.DebuggerNonUserCodeAttribute]
    public int CumQty {
      get { return cumQty_; }
      set {
        cumQty_ = value;
      }
    }

    /// <summary>Field number for the "CumValue" field.</summary>
    public const int CumValueFieldNumber = 20;
    private float cumValue_;
    /// <summary>
    ///約定代金
    /// </summary>
    [global::System.Diagnostics.DebuggerNonUserCodeAttribute]
    public float CumValue {
      get { return cumValue_; }
      set {
        cumValue_ = value;
      }
    }

    /// <summary>Field number for the "CxlQty" field.</summary>
    public const int CxlQtyFieldNumber = 21;
    private int cxlQty_;
    /// <summary>
    ///取消数量(内部)
    /// </summary>
    [global::System.Diagnostics.DebuggerNonUserCodeAttribute]
    public int CxlQty {
      get { return cxlQty_; }
      set {
        cxlQty_ = value;
      }
    }

    /// <summary>Field number for the "LeavesQty" field.</summary>
    public const int LeavesQtyFieldNumber = 22;
    private int leavesQty_;
    /// <summary>
    ///残株数量
    /// </summary>
    [global::System.Diagnostics.DebuggerNonUserCodeAttribute]
    public int LeavesQty {
      get { return leavesQty_; }
      set {
        leavesQty_ = value;
      }
    }

    /// <summary>Field number for the "Side" field.</summary>
    public const int SideFieldNumber = 23;
    private int side_;
    /// <summary>
    ///売買区分
    /// </summary>
    [global::System.Diagnostics.DebuggerNonUserCodeAttribute]
    public int Side {
      get { return side_; }
      set {
        side_ = value;
      }
    }

    /// <summary>Field number for the "CashMargin" field.</summary>
    public const int CashMarginFieldNumber = 24;
    private int cashMargin_;
    /// <summary>
    ///現金信用区分
    /// </summary>
    [global::System.Diagnostics.DebuggerNonUserCodeAttribute]
    public int CashMargin {
      get { return cashMargin_; }
      set {
        cashMargin_ = value;
      }
    }

    /// <summary>Field number for the "MarginTradeType" field.</summary>
    public const int MarginTradeTypeFieldNumber = 25;
    private int marginTradeType_;
    /// <summary>
    ///信用取引区分
    /// </summary>
    [global::System.Diagnostics.DebuggerNonUserCodeAttribute]
    public int MarginTradeType {
      get { return marginTradeType_; }
      set {
        marginTradeType_ = value;
      }
    }

    /// <summary>Field number for the "DerivType" field.</summary>
    public const int DerivTypeFieldNumber = 26;
    private int derivType_;
    [global::System.Diagnostics.DebuggerNonUserCodeAttribute]
    public int DerivType {
      get { return derivType_; }
      set {
        derivType_ = value;
      }
    }

    /// <summary>Field number for the "ExpireDay" field.</summary>
    public const int ExpireDayFieldNumber = 27;
    private int expireDay_;
    [global::System.Diagnostics.DebuggerNonUserCodeAttribute]
    public int ExpireDay {
      get { return expireDay_; }
      set {
        expireDay_ = value;
      }
    }

    /// <summary>Field number for the "IsAdjustedPrice" field.</summary>
    public const int IsAdjustedPriceFieldNumber = 28;
    private bool isAdjustedPrice_;
    [global::System.Diagnostics.DebuggerNonUserCodeAttribute]
    public bool IsAdjustedPrice {
      get { return isAdjustedPrice_; }
      set {
        isAdjustedPrice_ = value;
      }
    }

    /// <summary>Field number for the "SeqNum" field.</summary>
    public const int SeqNumFieldNumber = 29;
    private int seqNum_;
    /// <summary>
    ///内部値注文：注文状況通知シーケンス番号
    /// </summary>
    [global::System.Diagnostics.DebuggerNonUserCodeAttribute]
    public int SeqNum {
      get { return seqNum_; }
      set {
        seqNum_ = value;
      }
    }

    /// <summary>Field number for the "UpdSeqNum" field.</summary>
    public const int UpdSeqNumFieldNumber = 30;
    private int updSeqNum_;
    /// <summary>
    ///源証券保有更新シーケンス番号
    /// </summary>
    [global::System.Diagnostics.DebuggerNonUserCodeAttribute]
    public int UpdSeqNum {
      get { return updSeqNum_; }
      set {
        updSeqNum_ = value;
      }
    }

    /// <summary>Field number for the "OrderDetails" field.</summary>
    public const int OrderDetailsFieldNumber = 31;
    /// <summary>
    /// The tag 250 is (31 &lt;&lt; 3) | 2, field 31 with the length-delimited wire type; WriteTo,
    /// CalculateSize and MergeFrom all use this one codec, so the tag is kept in a single place.
    /// </summary>
    private static readonly pb::FieldCodec<global::Quanolor.ApiNext.Dist.GRPCProto.OrderDetailInfo> _repeated_orderDetails_codec
        = pb::FieldCodec.ForMessage(250, global::Quanolor.ApiNext.Dist.GRPCProto.OrderDetailInfo.Parser);
    /// <summary>
    /// Read-only and created with the instance, so the list is never null; callers change its
    /// contents through the getter, for example with Add or Clear, because there is no setter.
    /// </summary>
    private readonly pbc::RepeatedField<global::Quanolor.ApiNext.Dist.GRPCProto.OrderDetailInfo> orderDetails_ = new pbc::RepeatedField<global::Quanolor.ApiNext.Dist.GRPCProto.OrderDetailInfo>();
    /// <summary>
    ///約定情報
    /// </summary>
    [global::System.Diagnostics.DebuggerNonUserCodeAttribute]
    public pbc::RepeatedField<global::Quanolor.ApiNext.Dist.GRPCProto.OrderDetailInfo> OrderDetails {
      get { return orderDetails_; }
    }

    [global::System.Diagnostics.DebuggerNonUserCodeAttribute]
    public override bool Equals(object other) {
      // The as cast yields null for any object that is not an OrderInfo, and the typed overload
      // then returns false.
      return Equals(other as OrderInfo);
    }

    [global::System.Diagnostics.DebuggerNonUserCodeAttribute]
    public bool Equals(OrderInfo other) {
      // A null argument is never equal; the same reference is equal without comparing any fields.
      if (ReferenceEquals(other, null)) {
        return false;
      }
      if (ReferenceEquals(other, this)) {
        return true;
      }
      // Compares fields in field-number order and returns false at the first difference; string
      // comparison with != is ordinal and case-sensitive.
      if (OrderId != other.OrderId) return false;
      if (Branch != other.Branch) return false;
      if (Account != other.Account) return false;
      if (SystemDay != other.SystemDay) return false;
      if (State != other.State) return false;
      if (RecvTime != other.RecvTime) return false;
      if (Symbol != other.Symbol) return false;
      if (Exchange != other.Exchange) return false;
      if (SecutiryType != other.SecutiryType) return false;
      if (FrontOrdType != other.FrontOrdType) return false;
      if (OrdType != other.OrdType) return false;
      if (TimeInForce != other.TimeInForce) return false;
      // Float fields use !=, so two instances that both hold NaN compare unequal, while 0 and -0
      // compare equal.
      if (RecvPrice != other.RecvPrice) return false;
      if (Price != other.Price) return false;
      if (PriceType != other.PriceType) return false;
      if (RecvQty != other.RecvQty) return false;
      if (OrderQty != other.OrderQty) return false;
      if (CumQty != other.CumQty) return false;
      if (CumValue != other.CumValue) return false;
      if (CxlQty != other.CxlQty) return false;
      if (LeavesQty != other.LeavesQty) return false;
      if (Side != other.Side) return false;
      if (CashMargin != other.CashMargin) return false;
      if (MarginTradeType != other.MarginTradeType) return false;
      if (DerivType != other.DerivType) return false;
      if (ExpireDay != other.ExpireDay) return false;
      if (IsAdjustedPrice != other.IsAdjustedPrice) return false;
      if (SeqNum != other.SeqNum) return false;
      if (UpdSeqNum != other.UpdSeqNum) return false;
      // RepeatedField.Equals compares the two lists' counts and then their elements pairwise in
      // order, so the same details in another order are unequal.
      if(!orderDetails_.Equals(other.orderDetails_)) return false;
      return true;
    }

    [global::System.Diagnostics.DebuggerNonUserCodeAttribute]
    public override int GetHashCode() {
      // Starts at 1 and XORs in the hash of each non-default field; with only SystemDay set to 5,
      // the scalar part is 1 ^ 5 = 4, because an int's hash is its own value.
      int hash = 1;
      // Skipping default values keeps the hash the same for instances that Equals treats as equal,
      // since such instances hold defaults in the same fields.
      if (OrderId.Length != 0) hash ^= OrderId.GetHashCode();
      if (Branch.Length != 0) hash ^= Branch.GetHashCode();
      if (Account.Length != 0) hash ^= Account.GetHashCode();
      if (SystemDay != 0) hash ^= SystemDay.GetHashCode();
      if (State != 0) hash ^= State.GetHashCode();
      if (RecvTime != 0L) hash ^= RecvTime.GetHashCode();
      if (Symbol.Length != 0) hash ^= Symbol.GetHashCode();
      if (Exchange != 0) hash ^= Exchange.GetHashCode();
      if (SecutiryType != 0) hash ^= SecutiryType.GetHashCode();
      if (FrontOrdType != 0) hash ^= FrontOrdType.GetHashCode();
      if (OrdType != 0) hash ^= OrdType.GetHashCode();
      if (TimeInForce != 0) hash ^= TimeInForce.GetHashCode();
      if (RecvPrice != 0F) hash ^= RecvPrice.GetHashCode();
      if (Price != 0F) hash ^= Price.GetHashCode();
      if (PriceType != 0) hash ^= PriceType.GetHashCode();
      if (RecvQty != 0) hash ^= RecvQty.GetHashCode();
      if (OrderQty != 0) hash ^= OrderQty.GetHashCode();
      if (CumQty != 0) hash ^= CumQty.GetHashCode();
      if (CumValue != 0F) hash ^= CumValue.GetHashCode();
      if (CxlQty != 0) hash ^= CxlQty.GetHashCode();
      if (LeavesQty != 0) hash ^= LeavesQty.GetHashCode();
      if (Side != 0) hash ^= Side.GetHashCode();
      if (CashMargin != 0) hash ^= CashMargin.GetHashCode();
      if (MarginTradeType != 0) hash ^= MarginTradeType.GetHashCode();
      if (DerivType != 0) hash ^= DerivType.GetHashCode();
      if (ExpireDay != 0) hash ^= ExpireDay.GetHashCode();
      if (IsAdjustedPrice != false) hash ^= IsAdjustedPrice.GetHashCode();
      if (SeqNum != 0) hash ^= SeqNum.GetHashCode();
      if (UpdSeqNum != 0) hash ^= UpdSeqNum.GetHashCode();
      // The detail list's hash is always mixed in, whether or not it is empty.
      hash ^= orderDetails_.GetHashCode();
      return hash;
    }

    [global::System.Diagnostics.DebuggerNonUserCodeAttribute]
    public override string ToString() {
      // Gives a JSON-style text of the message for logs and debugging, built from the descriptor's
      // field names.
      return pb::JsonFormatter.ToDiagnosticString(this);
    }

    [global::System.Diagnostics.DebuggerNonUserCodeAttribute]
    public void WriteTo(pb::CodedOutputStream output) {
      // Writes fields in ascending field-number order, each as a tag followed by its value, and
      // skips any field holding its default; the tag 10 is (1 << 3) | 2, field 1 with the
      // length-delimited wire type used for strings.
      if (OrderId.Length != 0) {
        output.WriteRawTag(10);
        output.WriteString(OrderId);
      }
      if (Branch.Length != 0) {
        output.WriteRawTag(18);
        output.WriteString(Branch);
      }
      if (Account.Length != 0) {
        output.WriteRawTag(26);
        output.WriteString(Account);
      }
      if (SystemDay != 0) {
        // Tag 32 is (4 << 3) | 0, field 4 with the varint wire type.
        output.WriteRawTag(32);
        output.WriteInt32(SystemDay);
      }
      if (State != 0) {
        output.WriteRawTag(40);
        output.WriteInt32(State);
      }
      if (RecvTime != 0L) {
        output.WriteRawTag(48);
        output.WriteInt64(RecvTime);
      }
      if (Symbol.Length != 0) {
        output.WriteRawTag(58);
        output.WriteString(Symbol);
      }
      if (Exchange != 0) {
        output.WriteRawTag(64);
        output.WriteInt32(Exchange);
      }
      if (SecutiryType != 0) {
        output.WriteRawTag(72);
        output.WriteInt32(SecutiryType);
      }
      if (FrontOrdType != 0) {
        output.WriteRawTag(80);
        output.WriteInt32(FrontOrdType);
      }
      if (OrdType != 0) {
        output.WriteRawTag(96);
        output.WriteInt32(OrdType);
      }
      if (TimeInForce != 0) {
        output.WriteRawTag(104);
        output.WriteInt32(TimeInForce);
      }
      if (RecvPrice != 0F) {
        // Tag 117 is (14 << 3) | 5, field 14 with the fixed 32-bit wire type that floats use.
        output.WriteRawTag(117);
        output.WriteFloat(RecvPrice);
      }
      if (Price != 0F) {
        output.WriteRawTag(125);
        output.WriteFloat(Price);
      }
      if (PriceType != 0) {
        // Field 16 gives (16 << 3) | 0 = 128, which no longer fits in one varint byte, so the tag
        // goes out as the two bytes 128 and 1; every field from here on has a two-byte tag.
        output.WriteRawTag(128, 1);
        output.WriteInt32(PriceType);
      }
      if (RecvQty != 0) {
        output.WriteRawTag(136, 1);
        output.WriteInt32(RecvQty);
      }
      if (OrderQty != 0) {
        output.WriteRawTag(144, 1);
        output.WriteInt32(OrderQty);
      }
      if (CumQty != 0) {
        output.WriteRawTag(152, 1);
        output.WriteInt32(CumQty);
      }
      if (CumValue != 0F) {
        // Tag (20 << 3) | 5 = 165; as a varint this is the low seven bits with the continuation
        // bit set, 165, followed by 165 >> 7 = 1.
        output.WriteRawTag(165, 1);
        output.WriteFloat(CumValue);
      }
      if (CxlQty != 0) {
        output.WriteRawTag(168, 1);
        output.WriteInt32(CxlQty);
      }
      if (LeavesQty != 0) {
        output.WriteRawTag(176, 1);
        output.WriteInt32(LeavesQty);
      }
      if (Side != 0) {
        output.WriteRawTag(184, 1);
        output.WriteInt32(Side);
      }
      if (CashMargin != 0) {
        output.WriteRawTag(192, 1);
        output.WriteInt32(CashMargin);
      }
      if (MarginTradeType != 0) {
        output.WriteRawTag(200, 1);
        output.WriteInt32(MarginTradeType);
      }
      if (DerivType != 0) {
        output.WriteRawTag(208, 1);
        output.WriteInt32(DerivType);
      }
      if (ExpireDay != 0) {
        output.WriteRawTag(216, 1);
        output.WriteInt32(ExpireDay);
      }
      if (IsAdjustedPrice != false) {
        // Tag (28 << 3) | 0 = 224, sent as the bytes 224 and 1, followed by one byte for true.
        output.WriteRawTag(224, 1);
        output.WriteBool(IsAdjustedPrice);
      }
      if (SeqNum != 0) {
        output.WriteRawTag(232, 1);
        output.WriteInt32(SeqNum);
      }
      if (UpdSeqNum != 0) {
        output.WriteRawTag(240, 1);
        output.WriteInt32(UpdSeqNum);
      }
      // Written last; each element goes out with tag 250, a length prefix and its own encoding,
      // and an empty list writes nothing.
      orderDetails_.WriteTo(output, _repeated_orderDetails_codec);
    }

    [global::System.Diagnostics.DebuggerNonUserCodeAttribute]
    public int CalculateSize() {
      // Must add up to exactly the bytes WriteTo emits for the same state, with one tag byte for
      // fields 1 to 15 and two for fields 16 and above, skipping the same default values.
      int size = 0;
      if (OrderId.Length != 0) {
        // ComputeStringSize counts the length prefix plus the UTF-8 bytes, so "AB" gives 1 + 2 =
        // 3, and the field's total with its tag is 4.
        size += 1 + pb::CodedOutputStream.ComputeStringSize(OrderId);
      }
      if (Branch.Length != 0) {
        size += 1 + pb::CodedOutputStream.ComputeStringSize(Branch);
      }
      if (Account.Length != 0) {
        size += 1 + pb::CodedOutputStream.ComputeStringSize(Account);
      }
      if (SystemDay != 0) {
        // A varint takes one byte for values 0 to 127 and two for values up to 16383 (300 takes
        // two); a negative int32 is sign-extended and always takes ten bytes.
        size += 1 + pb::CodedOutputStream.ComputeInt32Size(SystemDay);
      }
      if (State != 0) {
        size += 1 + pb::CodedOutputStream.ComputeInt32Size(State);
      }
      if (RecvTime != 0L) {
        size += 1 + pb::CodedOutputStream.ComputeInt64Size(RecvTime);
      }
      if (Symbol.Length != 0) {
        size += 1 + pb::CodedOutputStream.ComputeStringSize(Symbol);
      }
      if (Exchange != 0) {
        size += 1 + pb::CodedOutputStream.ComputeInt32Size(Exchange);
      }
      if (SecutiryType != 0) {
        size += 1 + pb::CodedOutputStream.ComputeInt32Size(SecutiryType);
      }
      if (FrontOrdType != 0) {
        size += 1 + pb::CodedOutputStream.ComputeInt32Size(FrontOrdType);
      }
      if (OrdType != 0) {
        size += 1 + pb::CodedOutputStream.ComputeInt32Size(OrdType);
      }
      if (TimeInForce != 0) {
        size += 1 + pb::CodedOutputStream.ComputeInt32Size(TimeInForce);
      }
      if (RecvPrice != 0F) {
        // One tag byte plus a fixed four-byte float, whatever the value.
        size += 1 + 4;
      }
      if (Price != 0F) {
        size += 1 + 4;
      }
      if (PriceType != 0) {
        // Two tag bytes from here on, matching the two-byte tags in WriteTo.
        size += 2 + pb::CodedOutputStream.ComputeInt32Size(PriceType);
      }
      if (RecvQty != 0) {
        size += 2 + pb::CodedOutputStream.ComputeInt32Size(RecvQty);
      }
      if (OrderQty != 0) {
        size += 2 + pb::CodedOutputStream.ComputeInt32Size(OrderQty);
      }
      if (CumQty != 0) {
        size += 2 + pb::CodedOutputStream.ComputeInt32Size(CumQty);
      }
      if (CumValue != 0F) {
        size += 2 + 4;
      }
      if (CxlQty != 0) {
        size += 2 + pb::CodedOutputStream.ComputeInt32Size(CxlQty);
      }
      if (LeavesQty != 0) {
        size += 2 + pb::CodedOutputStream.ComputeInt32Size(LeavesQty);
      }
      if (Side != 0) {
        size += 2 + pb::CodedOutputStream.ComputeInt32Size(Side);
      }
      if (CashMargin != 0) {
        size += 2 + pb::CodedOutputStream.ComputeInt32Size(CashMargin);
      }
      if (MarginTradeType != 0) {
        size += 2 + pb::CodedOutputStream.ComputeInt32Size(MarginTradeType);
      }
      if (DerivType != 0) {
        size += 2 + pb::CodedOutputStream.ComputeInt32Size(DerivType);
      }
      if (ExpireDay != 0) {
        size += 2 + pb::CodedOutputStream.ComputeInt32Size(ExpireDay);
      }
      if (IsAdjustedPrice != false) {
        // Two tag bytes plus one byte for the bool.
        size += 2 + 1;
      }
      if (SeqNum != 0) {
        size += 2 + pb::CodedOutputStream.ComputeInt32Size(SeqNum);
      }
      if (UpdSeqNum != 0) {
        size += 2 + pb::CodedOutputStream.ComputeInt32Size(UpdSeqNum);
      }
      // The codec counts, for each element, the two tag bytes, the length prefix and the element's
      // own size.
      size += orderDetails_.CalculateSize(_repeated_orderDetails_codec);
      return size;
    }

    [global::System.Diagnostics.DebuggerNonUserCodeAttribute]
    public void MergeFrom(OrderInfo other) {
      // Merging from null leaves this instance unchanged.
      if (other == null) {
        return;
      }
      // Only values that are not defaults overwrite this instance, so merging can set a field but
      // can never reset it to 0, false or an empty string.
      if (other.OrderId.Length != 0) {
        OrderId = other.OrderId;
      }
      if (other.Branch.Length != 0) {
        Branch = other.Branch;
      }
      if (other.Account.Length != 0) {
        Account = other.Account;
      }
      if (other.SystemDay != 0) {
        SystemDay = other.SystemDay;
      }
      if (other.State != 0) {
        State = other.State;
      }
      if (other.RecvTime != 0L) {
        RecvTime = other.RecvTime;
      }
      if (other.Symbol.Length != 0) {
        Symbol = other.Symbol;
      }
      if (other.Exchange != 0) {
        Exchange = other.Exchange;
      }
      if (other.SecutiryType != 0) {
        SecutiryType = other.SecutiryType;
      }
      if (other.FrontOrdType != 0) {
        FrontOrdType = other.FrontOrdType;
      }
      if (other.OrdType != 0) {
        OrdType = other.OrdType;
      }
      if (other.TimeInForce != 0) {
        TimeInForce = other.TimeInForce;
      }
      if (other.RecvPrice != 0F) {
        RecvPrice = other.RecvPrice;
      }
      // A -0 float compares equal to 0F here, so it is treated as a default and not copied.
      if (other.Price != 0F) {
        Price = other.Price;
      }
      if (other.PriceType != 0) {
        PriceType = other.PriceType;
      }
      if (other.RecvQty != 0) {
        RecvQty = other.RecvQty;
      }
      if (other.OrderQty != 0) {
        OrderQty = other.OrderQty;
      }
      if (other.CumQty != 0) {
        CumQty = other.CumQty;
      }
      if (other.CumValue != 0F) {
        CumValue = other.CumValue;
      }
      if (other.CxlQty != 0) {
        CxlQty = other.CxlQty;
      }
      if (other.LeavesQty != 0) {
        LeavesQty = other.LeavesQty;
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
      if (other.DerivType != 0) {
        DerivType = other.DerivType;
      }
      if (other.ExpireDay != 0) {
        ExpireDay = other.ExpireDay;
      }
      if (other.IsAdjustedPrice != false) {
        IsAdjustedPrice = other.IsAdjustedPrice;
      }
      if (other.SeqNum != 0) {
        SeqNum = other.SeqNum;
      }
      if (other.UpdSeqNum != 0) {
        UpdSeqNum = other.UpdSeqNum;
      }
      // Appends the other message's details after the existing ones and does not replace them, so
      // merging the same source twice lists its details twice.
      orderDetails_.Add(other.orderDetails_);
    }

    [global::System.Diagnostics.DebuggerNonUserCodeAttribute]
    public void MergeFrom(pb::CodedInputStream input) {
      // ReadTag returns 0 at the end of the input, which ends the loop; each other tag chooses
      // which field its following value goes into.
      uint tag;
      while ((tag = input.ReadTag()) != 0) {
        switch(tag) {
          // Tags this message does not know are skipped with their values and dropped, so writing
          // the message out again will not include them.
          default:
            input.SkipLastField();
            break;
          case 10: {
            // If a field arrives more than once, the last value read wins; unlike
            // MergeFrom(OrderInfo), an explicit 0 or empty string in the input does overwrite.
            OrderId = input.ReadString();
            break;
          }
          case 18: {
            Branch = input.ReadString();
            break;
          }
          case 26: {
            Account = input.ReadString();
            break;
          }
          case 32: {
            SystemDay = input.ReadInt32();
            break;
          }
          case 40: {
            State = input.ReadInt32();
            break;
          }
          case 48: {
            RecvTime = input.ReadInt64();
            break;
          }
          case 58: {
            Symbol = input.ReadString();
            break;
          }
          case 64: {
            Exchange = input.ReadInt32();
            break;
          }
          case 72: {
            SecutiryType = input.ReadInt32();
            break;
          }
          case 80: {
            FrontOrdType = input.ReadInt32();
            break;
          }
          case 96: {
            OrdType = input.ReadInt32();
            break;
          }
          case 104: {
            TimeInForce = input.ReadInt32();
            break;
          }
          case 117: {
            // Tag 117 carries a four-byte fixed float, so ReadFloat consumes exactly four bytes.
            RecvPrice = input.ReadFloat();
            break;
          }
          case 125: {
            Price = input.ReadFloat();
            break;
          }
          case 128: {
            // ReadTag returns the decoded varint, so the two wire bytes 128 and 1 arrive here as
            // the single value 128.
            PriceType = input.ReadInt32();
            break;
          }
          case 136: {
            RecvQty = input.ReadInt32();
            break;
          }
          case 144: {
            OrderQty = input.ReadInt32();
            break;
          }
          case 152: {
            CumQty = input.ReadInt32();
            break;
          }
          case 165: {
            CumValue = input.ReadFloat();
            break;
          }
          case 168: {
            CxlQty = input.ReadInt32();
            break;
          }
          case 176: {
            LeavesQty = input.ReadInt32();
            break;
          }
          case 184: {
            Side = input.ReadInt32();
            break;
          }
          case 192: {
            CashMargin = input.ReadInt32();
            break;
          }
          case 200: {
            MarginTradeType = input.ReadInt32();
            break;
          }
          case 208: {
            DerivType = input.ReadInt32();
            break;
          }
          case 216: {
            ExpireDay = input.ReadInt32();
            break;
          }
          case 224: {
            // Tag 224 comes from the two bytes 224 and 1; ReadBool then reads the varint value.
            IsAdjustedPrice = input.ReadBool();
            break;
          }
          case 232: {
            SeqNum = input.ReadInt32();
            break;
          }
          case 240: {
            UpdSeqNum = input.ReadInt32();
            break;
          }
          case 250: {
            // Each tag 250 record adds one detail to the end of the list, so records spread
            // through the input all accumulate instead of replacing each other.
            orderDetails_.AddEntriesFrom(input, _repeated_orderDetails_codec);
            break;
          }
        }
      }
    }

  }

  #endregion

}

#endregion Designer generated code
