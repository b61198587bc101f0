/*
 * Defines the order-detail message as a protobuf message class that holds scalar order fields and
 * a list of TriggerInfo messages, and converts it to and from the protobuf binary format. WriteTo
 * and CalculateSize walk the fields in ascending field-number order and skip any field still at
 * its default (empty string or zero), so both must apply the same checks for the written byte
 * count to match the computed one. The static Parser builds an empty instance and fills it through
 * MergeFrom(CodedInputStream). MergeFrom(OrderDetailInfo) overlays only the non-default values of
 * another message and appends its triggers. Clone, Equals and GetHashCode cover every field,
 * including the trigger list.
 */
using pb = global::Google.Protobuf;
using pbc = global::Google.Protobuf.Collections;
using pbr = global::Google.Protobuf.Reflection;
using scg = global::System.Collections.Generic;
namespace Quanolor.ApiNext.Dist.GRPCProto {

  /// <summary>注文詳細情報</summary>
  [global::System.Diagnostics.DebuggerDisplayAttribute("{ToString(),nq}")]
  public sealed class OrderDetailInfo : pb::IMessage<OrderDetailInfo> {
    /// <summary>
    /// Shared parser whose factory returns a fresh empty instance, which the library then fills by
    /// calling MergeFrom(CodedInputStream).
    /// </summary>
    private static readonly pb::MessageParser<OrderDetailInfo> _parser = new pb::MessageParser<OrderDetailInfo>(() => new OrderDetailInfo());

    /// <summary>Field number for the "OrderDetailId" field.</summary>
    public const int OrderDetailIdFieldNumber = 1;
    /// <summary>
    /// Starts as "" rather than null and the setter rejects null, so the Length checks in WriteTo,
    /// CalculateSize, GetHashCode and MergeFrom can never hit a null string.
    /// </summary>
    private string orderDetailId_ = "";
    /// <summary>
    ///注文詳細情報ID
    /// </summary>
    public string OrderDetailId {
      get { return orderDetailId_; }
      set {
        // CheckNotNull throws ArgumentNullException on null, so assigning null fails at once
        // instead of during serialization.
        orderDetailId_ = pb::ProtoPreconditions.CheckNotNull(value, "value");
      }
    }

    /// <summary>Field number for the "RecType" field.</summary>
    public const int RecTypeFieldNumber = 2;
    private int recType_;
    
    /// <summary>レコード種別</summary>
    public int RecType {
      get { return recType_; }
      set {
        recType_ = value;
      }
    }

    /// <summary>Field number for the "State" field.</summary>
    public const int StateFieldNumber = 3;
    private int state_;
    
    /// <summary>受注状態</summary>
    public int State {
      get { return state_; }
      set {
        state_ = value;
      }
    }

    /// <summary>Field number for the "SystemDay" field.</summary>
    public const int SystemDayFieldNumber = 4;
    private int systemDay_;
    
    public int SystemDay {
      get { return systemDay_; }
      set {
        systemDay_ = value;
      }
    }

    /// <summary>Field number for the "RejReason" field.</summary>
    public const int RejReasonFieldNumber = 5;
    private int rejReason_;
    
    /// <summary>リジェクト理由</summary>
    public int RejReason {
      get { return rejReason_; }
      set {
        rejReason_ = value;
      }
    }

    /// <summary>Field number for the "OrdType" field.</summary>
    public const int OrdTypeFieldNumber = 6;
    private int ordType_;
    
    /// <summary>注文訂正取消送信区分</summary>
    public int OrdType {
      get { return ordType_; }
      set {
        ordType_ = value;
      }
    }

    /// <summary>Field number for the "Price" field.</summary>
    public const int PriceFieldNumber = 7;
    /// <summary>
    /// Float fields are written as fixed 4-byte values, not varints, which is why CalculateSize
    /// adds a flat 1 + 4 for each of them.
    /// </summary>
    private float price_;
    
    /// <summary>参考単価</summary>
    public float Price {
      get { return price_; }
      set {
        price_ = value;
      }
    }

    /// <summary>Field number for the "Qty" field.</summary>
    public const int QtyFieldNumber = 8;
    private int qty_;
    
    /// <summary>注文株数・訂正後株数</summary>
    public int Qty {
      get { return qty_; }
      set {
        qty_ = value;
      }
    }

    /// <summary>Field number for the "Commission" field.</summary>
    public const int CommissionFieldNumber = 9;
    private float commission_;
    
    /// <summary>委託手数料</summary>
    public float Commission {
      get { return commission_; }
      set {
        commission_ = value;
      }
    }

    /// <summary>Field number for the "CommissionTax" field.</summary>
    public const int CommissionTaxFieldNumber = 10;
    private float commissionTax_;
    
    /// <summary>委託手数料消費税</summary>
    public float CommissionTax {
      get { return commissionTax_; }
      set {
        commissionTax_ = value;
      }
    }

    /// <summary>Field number for the "SeqNum" field.</summary>
    public const int SeqNumFieldNumber = 11;
    private int seqNum_;
    
    /// <summary>通番</summary>
    public int SeqNum {
      get { return seqNum_; }
      set {
        seqNum_ = value;
      }
    }

    /// <summary>Field number for the "Triggers" field.</summary>
    public const int TriggersFieldNumber = 12;
    /// <summary>
    /// Codec for the repeated message field: 98 is (12 &lt;&lt; 3) | 2, meaning field 12 with
    /// length-delimited wire type, and each element is read through TriggerInfo.Parser.
    /// </summary>
    private static readonly pb::FieldCodec<global::Quanolor.ApiNext.Dist.GRPCProto.TriggerInfo> _repeated_triggers_codec
        = pb::FieldCodec.ForMessage(98, global::Quanolor.ApiNext.Dist.GRPCProto.TriggerInfo.Parser);
    /// <summary>
    /// Readonly with a getter only, so callers change the triggers by editing this list in place;
    /// the instance itself is replaced only in the copy constructor.
    /// </summary>
    private readonly pbc::RepeatedField<global::Quanolor.ApiNext.Dist.GRPCProto.TriggerInfo> triggers_ = new pbc::RepeatedField<global::Quanolor.ApiNext.Dist.GRPCProto.TriggerInfo>();
    
    public pbc::RepeatedField<global::Quanolor.ApiNext.Dist.GRPCProto.TriggerInfo> Triggers {
      get { return triggers_; }
    }

    [global::System.Diagnostics.DebuggerNonUserCodeAttribute]
    public static pb::MessageParser<OrderDetailInfo> Parser { get { return _parser; } }

    [global::System.Diagnostics.DebuggerNonUserCodeAttribute]
    public static pbr::MessageDescriptor Descriptor {
      // Looked up by position 12 in the message-type list of the reflection class's file
      // descriptor.
      get { return global::Quanolor.ApiNext.Dist.GRPCProto.QuanolorApiNextDistGRPCProtoReflection.Descriptor.MessageTypes[12]; }
    }

    [global::System.Diagnostics.DebuggerNonUserCodeAttribute]
    pbr::MessageDescriptor pb::IMessage.Descriptor {
      get { return Descriptor; }
    }

    [global::System.Diagnostics.DebuggerNonUserCodeAttribute]
    public OrderDetailInfo() {
    }

    [global::System.Diagnostics.DebuggerNonUserCodeAttribute]
    public OrderDetailInfo(OrderDetailInfo other) : this() {
      // Strings are immutable, so sharing them between the copies is harmless; only the trigger
      // list gets its own instance through Clone.
      orderDetailId_ = other.orderDetailId_;
      recType_ = other.recType_;
      state_ = other.state_;
      systemDay_ = other.systemDay_;
      rejReason_ = other.rejReason_;
      ordType_ = other.ordType_;
      price_ = other.price_;
      qty_ = other.qty_;
      commission_ = other.commission_;
      commissionTax_ = other.commissionTax_;
      seqNum_ = other.seqNum_;
      triggers_ = other.triggers_.Clone();
    }

    [global::System.Diagnostics.DebuggerNonUserCodeAttribute]
    public OrderDetailInfo Clone() {
      return new OrderDetailInfo(this);
    }

    [global::System.Diagnostics.DebuggerNonUserCodeAttribute]
    public override bool Equals(object other) {
      return Equals(other as OrderDetailInfo);
    }

    [global::System.Diagnostics.DebuggerNonUserCodeAttribute]
    public bool Equals(OrderDetailInfo other) {
      if (ReferenceEquals(other, null)) {
        return false;
      }
      if (ReferenceEquals(other, this)) {
        return true;
      }
      if (OrderDetailId != other.OrderDetailId) return false;
      if (RecType != other.RecType) return false;
      if (State != other.State) return false;
      if (SystemDay != other.SystemDay) return false;
      if (RejReason != other.RejReason) return false;
      if (OrdType != other.OrdType) return false;
      // Floats are compared with !=, so a Price of NaN makes two distinct instances unequal even
      // when every other field matches.
      if (Price != other.Price) return false;
      if (Qty != other.Qty) return false;
      if (Commission != other.Commission) return false;
      if (CommissionTax != other.CommissionTax) return false;
      if (SeqNum != other.SeqNum) return false;
      if(!triggers_.Equals(other.triggers_)) return false;
      return true;
    }

    [global::System.Diagnostics.DebuggerNonUserCodeAttribute]
    public override int GetHashCode() {
      // Starts from 1 and XORs in the hash of each non-default field, so fields left at their
      // default add nothing and equal messages get equal hashes. String hashes are randomized per
      // process in .NET, so this value is not stable across runs.
      int hash = 1;
      if (OrderDetailId.Length != 0) hash ^= OrderDetailId.GetHashCode();
      if (RecType != 0) hash ^= RecType.GetHashCode();
      if (State != 0) hash ^= State.GetHashCode();
      if (SystemDay != 0) hash ^= SystemDay.GetHashCode();
      if (RejReason != 0) hash ^= RejReason.GetHashCode();
      if (OrdType != 0) hash ^= OrdType.GetHashCode();
      if (Price != 0F) hash ^= Price.GetHashCode();
      if (Qty != 0) hash ^= Qty.GetHashCode();
      if (Commission != 0F) hash ^= Commission.GetHashCode();
      if (CommissionTax != 0F) hash ^= CommissionTax.GetHashCode();
      if (SeqNum != 0) hash ^= SeqNum.GetHashCode();
      hash ^= triggers_.GetHashCode();
      return hash;
    }

    [global::System.Diagnostics.DebuggerNonUserCodeAttribute]
    public override string ToString() {
      return pb::JsonFormatter.ToDiagnosticString(this);
    }

    [global::System.Diagnostics.DebuggerNonUserCodeAttribute]
    public void WriteTo(pb::CodedOutputStream output) {
      // Fields at their default value are not written at all, so a reader cannot tell an explicit
      // 0 or "" from an unset field.
      if (OrderDetailId.Length != 0) {
        // Tag 10 is (1 << 3) | 2: field 1, length-delimited. The int tags below use wire type 0,
        // for example 16 = (2 << 3) | 0 for RecType.
        output.WriteRawTag(10);
        output.WriteString(OrderDetailId);
      }
      if (RecType != 0) {
        output.WriteRawTag(16);
        output.WriteInt32(RecType);
      }
      if (State != 0) {
        output.WriteRawTag(24);
        output.WriteInt32(State);
      }
      if (SystemDay != 0) {
        output.WriteRawTag(32);
        output.WriteInt32(SystemDay);
      }
      if (RejReason != 0) {
        output.WriteRawTag(40);
        output.WriteInt32(RejReason);
      }
      if (OrdType != 0) {
        output.WriteRawTag(48);
        output.WriteInt32(OrdType);
      }
      if (Price != 0F) {
        // 61 is (7 << 3) | 5: field 7 with 32-bit fixed wire type. A Price of -0F compares equal
        // to 0F and is therefore skipped.
        output.WriteRawTag(61);
        output.WriteFloat(Price);
      }
      if (Qty != 0) {
        output.WriteRawTag(64);
        output.WriteInt32(Qty);
      }
      if (Commission != 0F) {
        output.WriteRawTag(77);
        output.WriteFloat(Commission);
      }
      if (CommissionTax != 0F) {
        output.WriteRawTag(85);
        output.WriteFloat(CommissionTax);
      }
      if (SeqNum != 0) {
        output.WriteRawTag(88);
        output.WriteInt32(SeqNum);
      }
      // Writes one tag-98 record per trigger, each prefixed with its length. An empty list writes
      // nothing.
      triggers_.WriteTo(output, _repeated_triggers_codec);
    }

    [global::System.Diagnostics.DebuggerNonUserCodeAttribute]
    public int CalculateSize() {
      int size = 0;
      if (OrderDetailId.Length != 0) {
        // Every tag here takes 1 byte because the largest tag, 98, is below 128. For example,
        // OrderDetailId "AB" takes 1 tag byte + 1 length byte + 2 data bytes = 4.
        size += 1 + pb::CodedOutputStream.ComputeStringSize(OrderDetailId);
      }
      if (RecType != 0) {
        // ComputeInt32Size gives 1 byte for values 0–127 but 10 bytes for any negative value,
        // because negative int32 values are sign-extended to 64-bit varints. RecType = 3 costs 2
        // bytes, while RecType = -1 costs 11.
        size += 1 + pb::CodedOutputStream.ComputeInt32Size(RecType);
      }
      if (State != 0) {
        size += 1 + pb::CodedOutputStream.ComputeInt32Size(State);
      }
      if (SystemDay != 0) {
        size += 1 + pb::CodedOutputStream.ComputeInt32Size(SystemDay);
      }
      if (RejReason != 0) {
        size += 1 + pb::CodedOutputStream.ComputeInt32Size(RejReason);
      }
      if (OrdType != 0) {
        size += 1 + pb::CodedOutputStream.ComputeInt32Size(OrdType);
      }
      if (Price != 0F) {
        size += 1 + 4;
      }
      if (Qty != 0) {
        size += 1 + pb::CodedOutputStream.ComputeInt32Size(Qty);
      }
      if (Commission != 0F) {
        size += 1 + 4;
      }
      if (CommissionTax != 0F) {
        size += 1 + 4;
      }
      if (SeqNum != 0) {
        size += 1 + pb::CodedOutputStream.ComputeInt32Size(SeqNum);
      }
      // Adds the tag, length prefix and body size of each trigger, and matches what
      // triggers_.WriteTo emits.
      size += triggers_.CalculateSize(_repeated_triggers_codec);
      return size;
    }

    [global::System.Diagnostics.DebuggerNonUserCodeAttribute]
    public void MergeFrom(OrderDetailInfo other) {
      // Merging null is a no-op rather than an error.
      if (other == null) {
        return;
      }
      // Only non-default values overwrite, so a merge can never reset a field back to "" or 0. A
      // source with Qty = 0 leaves the target's Qty unchanged.
      if (other.OrderDetailId.Length != 0) {
        OrderDetailId = other.OrderDetailId;
      }
      if (other.RecType != 0) {
        RecType = other.RecType;
      }
      if (other.State != 0) {
        State = other.State;
      }
      if (other.SystemDay != 0) {
        SystemDay = other.SystemDay;
      }
      if (other.RejReason != 0) {
        RejReason = other.RejReason;
      }
      if (other.OrdType != 0) {
        OrdType = other.OrdType;
      }
      if (other.Price != 0F) {
        Price = other.Price;
      }
      if (other.Qty != 0) {
        Qty = other.Qty;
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
      // Appends rather than replaces, so merging the same source twice duplicates its triggers.
      triggers_.Add(other.triggers_);
    }

    [global::System.Diagnostics.DebuggerNonUserCodeAttribute]
    public void MergeFrom(pb::CodedInputStream input) {
      uint tag;
      // ReadTag returns 0 at the end of the input or of the current length limit, which ends the
      // loop. For a nested TriggerInfo, the limit is the end of that element.
      while ((tag = input.ReadTag()) != 0) {
        switch(tag) {
          default:
            // Unknown tags, including known field numbers with an unexpected wire type, are
            // skipped and not kept, so they are lost on re-serialization.
            input.SkipLastField();
            break;
          case 10: {
            // If a scalar field appears more than once in the input, the last value read wins,
            // because each case simply assigns.
            OrderDetailId = input.ReadString();
            break;
          }
          case 16: {
            RecType = input.ReadInt32();
            break;
          }
          case 24: {
            State = input.ReadInt32();
            break;
          }
          case 32: {
            SystemDay = input.ReadInt32();
            break;
          }
          case 40: {
            RejReason = input.ReadInt32();
            break;
          }
          case 48: {
            OrdType = input.ReadInt32();
            break;
          }
          case 61: {
            Price = input.ReadFloat();
            break;
          }
          case 64: {
            Qty = input.ReadInt32();
            break;
          }
          case 77: {
            Commission = input.ReadFloat();
            break;
          }
          case 85: {
            CommissionTax = input.ReadFloat();
            break;
          }
          case 88: {
            SeqNum = input.ReadInt32();
            break;
          }
          case 98: {
            // Each tag-98 occurrence parses one length-delimited TriggerInfo and appends it, so
            // elements keep their input order.
            triggers_.AddEntriesFrom(input, _repeated_triggers_codec);
            break;
          }
        }
      }
    }

  }

}
