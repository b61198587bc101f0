/*
 * Protocol Buffers message classes for order notifications: a request that picks commodity types
 * and which status changes to report, a response that carries a response type, a disconnect
 * reason, an optional order and a list of positions, and two records for a closing order and a
 * closed execution. Each class keeps its fields in private backing members and reads and writes
 * them in the proto3 wire format through CodedInputStream and CodedOutputStream, leaving out any
 * field that holds its default value. CalculateSize must agree byte for byte with WriteTo, because
 * the library sizes buffers and length prefixes from it before writing. Parsing goes through the
 * static Parser, which builds an empty instance and fills it with MergeFrom.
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
/// Request message whose three fields pick what to be notified about; a false flag and an empty
/// list are the defaults and are neither written nor merged.
/// </summary>
public sealed class OrderNotifyRequest : pb::IMessage<OrderNotifyRequest> {
  /// <summary>
  /// Factory handed to the library's parser: each ParseFrom call starts from a fresh empty request
  /// and fills it through MergeFrom(CodedInputStream).
  /// </summary>
  private static readonly pb::MessageParser<OrderNotifyRequest> _parser = new pb::MessageParser<OrderNotifyRequest>(() => new OrderNotifyRequest());
  /// <summary>
  /// Readonly and never null; the CommodityTypes property has no setter, so callers add or remove
  /// entries on this same list, and an empty list writes nothing.
  /// </summary>
  private readonly pbc::RepeatedField<global::Quanolor.ApiNext.Dist.GRPCProto.OrderCommodityTypeEnum> commodityTypes_ = new pbc::RepeatedField<global::Quanolor.ApiNext.Dist.GRPCProto.OrderCommodityTypeEnum>();
  [global::System.Diagnostics.DebuggerNonUserCodeAttribute]
  public static pb::MessageParser<OrderNotifyRequest> Parser { get { return _parser; } }

  [global::System.Diagnostics.DebuggerNonUserCodeAttribute]
  public static pbr::MessageDescriptor Descriptor {
    // Index 4 picks this message's entry from the file descriptor's message list, so it must stay
    // in step with the order of messages in that descriptor.
    get { return global::Quanolor.ApiNext.Dist.GRPCProto.QuanolorApiNextDistGRPCProtoReflection.Descriptor.MessageTypes[4]; }
  }

  [global::System.Diagnostics.DebuggerNonUserCodeAttribute]
  pbr::MessageDescriptor pb::IMessage.Descriptor {
    // Lets code that holds only an IMessage reach the same static descriptor.
    get { return Descriptor; }
  }

  [global::System.Diagnostics.DebuggerNonUserCodeAttribute]
  public OrderNotifyRequest() {
  }

  [global::System.Diagnostics.DebuggerNonUserCodeAttribute]
  public OrderNotifyRequest(OrderNotifyRequest other) : this() {
    // The list is cloned so that edits to the copy do not reach the source; the two bools copy by
    // value.
    commodityTypes_ = other.commodityTypes_.Clone();
    notifyOrderStatusChanged_ = other.notifyOrderStatusChanged_;
    notifyPositionStatusChanged_ = other.notifyPositionStatusChanged_;
  }

  [global::System.Diagnostics.DebuggerNonUserCodeAttribute]
  public OrderNotifyRequest Clone() {
    return new OrderNotifyRequest(this);
  }

  /// <summary>Field number for the "CommodityTypes" field.</summary>
  public const int CommodityTypesFieldNumber = 1;
  /// <summary>
  /// Tag 10 is field 1 with wire type 2 (1 &lt;&lt; 3 | 2), so the list is written packed: one tag,
  /// one byte length, then each enum value as a varint of its int number.
  /// </summary>
  private static readonly pb::FieldCodec<global::Quanolor.ApiNext.Dist.GRPCProto.OrderCommodityTypeEnum> _repeated_commodityTypes_codec
      = pb::FieldCodec.ForEnum(10, x => (int) x, x => (global::Quanolor.ApiNext.Dist.GRPCProto.OrderCommodityTypeEnum) x);
  [global::System.Diagnostics.DebuggerNonUserCodeAttribute]
  public pbc::RepeatedField<global::Quanolor.ApiNext.Dist.GRPCProto.OrderCommodityTypeEnum> CommodityTypes {
    get { return commodityTypes_; }
  }

  /// <summary>Field number for the "NotifyOrderStatusChanged" field.</summary>
  public const int NotifyOrderStatusChangedFieldNumber = 2;
  private bool notifyOrderStatusChanged_;
  [global::System.Diagnostics.DebuggerNonUserCodeAttribute]
  public bool NotifyOrderStatusChanged {
    get { return notifyOrderStatusChanged_; }
    set {
      notifyOrderStatusChanged_ = value;
    }
  }

  /// <summary>Field number for the "NotifyPositionStatusChanged" field.</summary>
  public const int NotifyPositionStatusChangedFieldNumber = 3;
  private bool notifyPositionStatusChanged_;
  [global::System.Diagnostics.DebuggerNonUserCodeAttribute]
  public bool NotifyPositionStatusChanged {
    get { return notifyPositionStatusChanged_; }
    set {
      notifyPositionStatusChanged_ = value;
    }
  }

  [global::System.Diagnostics.DebuggerNonUserCodeAttribute]
  public override bool Equals(object other) {
    // An argument that is not an OrderNotifyRequest becomes null through the as cast, and the
    // typed Equals then returns false.
    return Equals(other as OrderNotifyRequest);
  }

  [global::System.Diagnostics.DebuggerNonUserCodeAttribute]
  public bool Equals(OrderNotifyRequest other) {
    if (ReferenceEquals(other, null)) {
      return false;
    }
    if (ReferenceEquals(other, this)) {
      return true;
    }
    // RepeatedField.Equals compares the elements one by one in order, so the same types in a
    // different order make two requests unequal.
    if(!commodityTypes_.Equals(other.commodityTypes_)) return false;
    if (NotifyOrderStatusChanged != other.NotifyOrderStatusChanged) return false;
    if (NotifyPositionStatusChanged != other.NotifyPositionStatusChanged) return false;
    return true;
  }

  [global::System.Diagnostics.DebuggerNonUserCodeAttribute]
  public override int GetHashCode() {
    // Starts from 1 and XORs in only the non-default fields, so a request with both flags false
    // and an empty list hashes like a fresh one, in line with Equals.
    int hash = 1;
    hash ^= commodityTypes_.GetHashCode();
    if (NotifyOrderStatusChanged != false) hash ^= NotifyOrderStatusChanged.GetHashCode();
    if (NotifyPositionStatusChanged != false) hash ^= NotifyPositionStatusChanged.GetHashCode();
    return hash;
  }

  [global::System.Diagnostics.DebuggerNonUserCodeAttribute]
  public override string ToString() {
    // Formats the message as JSON text for logging and debugging.
    return pb::JsonFormatter.ToDiagnosticString(this);
  }

  [global::System.Diagnostics.DebuggerNonUserCodeAttribute]
  public void WriteTo(pb::CodedOutputStream output) {
    // Writes the fields in field-number order; the list comes first and emits nothing when it is
    // empty.
    commodityTypes_.WriteTo(output, _repeated_commodityTypes_codec);
    if (NotifyOrderStatusChanged != false) {
      // 16 is field 2 as a varint (2 << 3 | 0); a false flag is skipped, and readers see it as the
      // default.
      output.WriteRawTag(16);
      output.WriteBool(NotifyOrderStatusChanged);
    }
    if (NotifyPositionStatusChanged != false) {
      // 24 is field 3 as a varint (3 << 3 | 0).
      output.WriteRawTag(24);
      output.WriteBool(NotifyPositionStatusChanged);
    }
  }

  [global::System.Diagnostics.DebuggerNonUserCodeAttribute]
  public int CalculateSize() {
    int size = 0;
    size += commodityTypes_.CalculateSize(_repeated_commodityTypes_codec);
    if (NotifyOrderStatusChanged != false) {
      // One byte for tag 16 plus one byte for the varint true; this must change together with
      // WriteTo, or the length prefix of any message that contains this one will be wrong.
      size += 1 + 1;
    }
    if (NotifyPositionStatusChanged != false) {
      size += 1 + 1;
    }
    return size;
  }

  [global::System.Diagnostics.DebuggerNonUserCodeAttribute]
  public void MergeFrom(OrderNotifyRequest other) {
    // A null source is ignored instead of throwing.
    if (other == null) {
      return;
    }
    // Lists are appended, not replaced: merging a request that holds [A] into one that holds [B]
    // gives [B, A].
    commodityTypes_.Add(other.commodityTypes_);
    // Only a true flag is copied, so a merge can set a flag but never clear one.
    if (other.NotifyOrderStatusChanged != false) {
      NotifyOrderStatusChanged = other.NotifyOrderStatusChanged;
    }
    if (other.NotifyPositionStatusChanged != false) {
      NotifyPositionStatusChanged = other.NotifyPositionStatusChanged;
    }
  }

  [global::System.Diagnostics.DebuggerNonUserCodeAttribute]
  public void MergeFrom(pb::CodedInputStream input) {
    uint tag;
    // ReadTag returns 0 at the end of the input, which ends the loop; inside a nested message the
    // stream's limit makes the end look the same.
    while ((tag = input.ReadTag()) != 0) {
    switch(tag) {
        default:
          // Unknown tags, such as fields added by a newer schema, are skipped and dropped instead
          // of kept.
          input.SkipLastField();
          break;
        // Accepts both encodings of field 1: tag 10 for a packed run and tag 8 for a single
        // unpacked varint, so either form from a sender lands in the same list.
        case 10:
        case 8: {
          commodityTypes_.AddEntriesFrom(input, _repeated_commodityTypes_codec);
          break;
        }
        case 16: {
          // If a flag appears more than once in the stream, each read overwrites the last, so the
          // last occurrence wins.
          NotifyOrderStatusChanged = input.ReadBool();
          break;
        }
        case 24: {
          NotifyPositionStatusChanged = input.ReadBool();
          break;
        }
      }
    }
  }

}

/// <summary>
/// Response message with a response type, a disconnect reason, an optional order and a list of
/// position records; the enum defaults UnknownType and UnknownReason count as unset and are never
/// written.
/// </summary>
public sealed class OrderNotifyResponse : pb::IMessage<OrderNotifyResponse> {
  private static readonly pb::MessageParser<OrderNotifyResponse> _parser = new pb::MessageParser<OrderNotifyResponse>(() => new OrderNotifyResponse());
  /// <summary>
  /// Never null and has no setter; entries are parsed with PositionInfo.Parser through the codec
  /// declared further down.
  /// </summary>
  private readonly pbc::RepeatedField<global::Quanolor.ApiNext.Dist.GRPCProto.PositionInfo> positionInfoList_ = new pbc::RepeatedField<global::Quanolor.ApiNext.Dist.GRPCProto.PositionInfo>();
  [global::System.Diagnostics.DebuggerNonUserCodeAttribute]
  public static pb::MessageParser<OrderNotifyResponse> Parser { get { return _parser; } }

  [global::System.Diagnostics.DebuggerNonUserCodeAttribute]
  public static pbr::MessageDescriptor Descriptor {
    // Index 5 selects this message in the descriptor's message list.
    get { return global::Quanolor.ApiNext.Dist.GRPCProto.QuanolorApiNextDistGRPCProtoReflection.Descriptor.MessageTypes[5]; }
  }

  [global::System.Diagnostics.DebuggerNonUserCodeAttribute]
  pbr::MessageDescriptor pb::IMessage.Descriptor {
    get { return Descriptor; }
  }

  [global::System.Diagnostics.DebuggerNonUserCodeAttribute]
  public OrderNotifyResponse() {
  }

  [global::System.Diagnostics.DebuggerNonUserCodeAttribute]
  public OrderNotifyResponse(OrderNotifyResponse other) : this() {
    responseType_ = other.responseType_;
    disconnectReason_ = other.disconnectReason_;
    // The order is cloned instead of shared and stays null when the source has none; the position
    // list is cloned as well, so changes to the copy leave the source list alone.
    Order = other.order_ != null ? other.Order.Clone() : null;
    positionInfoList_ = other.positionInfoList_.Clone();
  }

  [global::System.Diagnostics.DebuggerNonUserCodeAttribute]
  public OrderNotifyResponse Clone() {
    return new OrderNotifyResponse(this);
  }

  /// <summary>Field number for the "ResponseType" field.</summary>
  public const int ResponseTypeFieldNumber = 1;
  /// <summary>
  /// Starts at UnknownType, the value that WriteTo, CalculateSize, MergeFrom and GetHashCode all
  /// treat as unset.
  /// </summary>
  private global::Quanolor.ApiNext.Dist.GRPCProto.ResponseTypeEnum responseType_ = global::Quanolor.ApiNext.Dist.GRPCProto.ResponseTypeEnum.UnknownType;
  [global::System.Diagnostics.DebuggerNonUserCodeAttribute]
  public global::Quanolor.ApiNext.Dist.GRPCProto.ResponseTypeEnum ResponseType {
    get { return responseType_; }
    set {
      responseType_ = value;
    }
  }

  /// <summary>Field number for the "DisconnectReason" field.</summary>
  public const int DisconnectReasonFieldNumber = 2;
  private global::Quanolor.ApiNext.Dist.GRPCProto.DisconnectReasonEnum disconnectReason_ = global::Quanolor.ApiNext.Dist.GRPCProto.DisconnectReasonEnum.UnknownReason;
  [global::System.Diagnostics.DebuggerNonUserCodeAttribute]
  public global::Quanolor.ApiNext.Dist.GRPCProto.DisconnectReasonEnum DisconnectReason {
    get { return disconnectReason_; }
    set {
      disconnectReason_ = value;
    }
  }

  /// <summary>Field number for the "Order" field.</summary>
  public const int OrderFieldNumber = 3;
  /// <summary>
  /// Null means the order is absent: WriteTo skips it, and parsing creates an instance only when
  /// field 3 arrives.
  /// </summary>
  private global::Quanolor.ApiNext.Dist.GRPCProto.OrderInfo order_;
  [global::System.Diagnostics.DebuggerNonUserCodeAttribute]
  public global::Quanolor.ApiNext.Dist.GRPCProto.OrderInfo Order {
    get { return order_; }
    set {
      order_ = value;
    }
  }

  /// <summary>Field number for the "PositionInfoList" field.</summary>
  public const int PositionInfoListFieldNumber = 4;
  /// <summary>
  /// Tag 34 is field 4, length-delimited (4 &lt;&lt; 3 | 2); each position is written with its own
  /// tag, length and body, because message fields cannot be packed.
  /// </summary>
  private static readonly pb::FieldCodec<global::Quanolor.ApiNext.Dist.GRPCProto.PositionInfo> _repeated_positionInfoList_codec
      = pb::FieldCodec.ForMessage(34, global::Quanolor.ApiNext.Dist.GRPCProto.PositionInfo.Parser);
  [global::System.Diagnostics.DebuggerNonUserCodeAttribute]
  public pbc::RepeatedField<global::Quanolor.ApiNext.Dist.GRPCProto.PositionInfo> PositionInfoList {
    get { return positionInfoList_; }
  }

  [global::System.Diagnostics.DebuggerNonUserCodeAttribute]
  public override bool Equals(object other) {
    return Equals(other as OrderNotifyResponse);
  }

  [global::System.Diagnostics.DebuggerNonUserCodeAttribute]
  public bool Equals(OrderNotifyResponse other) {
    if (ReferenceEquals(other, null)) {
      return false;
    }
    if (ReferenceEquals(other, this)) {
      return true;
    }
    if (ResponseType != other.ResponseType) return false;
    if (DisconnectReason != other.DisconnectReason) return false;
    // object.Equals treats two null orders as equal and otherwise calls OrderInfo.Equals.
    if (!object.Equals(Order, other.Order)) return false;
    if(!positionInfoList_.Equals(other.positionInfoList_)) return false;
    return true;
  }

  [global::System.Diagnostics.DebuggerNonUserCodeAttribute]
  public override int GetHashCode() {
    int hash = 1;
    // Default enum values are left out, which keeps the hash in line with Equals for absent
    // fields.
    if (ResponseType != global::Quanolor.ApiNext.Dist.GRPCProto.ResponseTypeEnum.UnknownType) hash ^= ResponseType.GetHashCode();
    if (DisconnectReason != global::Quanolor.ApiNext.Dist.GRPCProto.DisconnectReasonEnum.UnknownReason) hash ^= DisconnectReason.GetHashCode();
    if (order_ != null) hash ^= Order.GetHashCode();
    hash ^= positionInfoList_.GetHashCode();
    return hash;
  }

  [global::System.Diagnostics.DebuggerNonUserCodeAttribute]
  public override string ToString() {
    return pb::JsonFormatter.ToDiagnosticString(this);
  }

  [global::System.Diagnostics.DebuggerNonUserCodeAttribute]
  public void WriteTo(pb::CodedOutputStream output) {
    if (ResponseType != global::Quanolor.ApiNext.Dist.GRPCProto.ResponseTypeEnum.UnknownType) {
      // 8 is field 1 as a varint; the enum goes out as its int number.
      output.WriteRawTag(8);
      output.WriteEnum((int) ResponseType);
    }
    if (DisconnectReason != global::Quanolor.ApiNext.Dist.GRPCProto.DisconnectReasonEnum.UnknownReason) {
      output.WriteRawTag(16);
      output.WriteEnum((int) DisconnectReason);
    }
    if (order_ != null) {
      // 26 is field 3, length-delimited (3 << 3 | 2): WriteMessage puts the order's size in front
      // of its bytes as a length prefix.
      output.WriteRawTag(26);
      output.WriteMessage(Order);
    }
    positionInfoList_.WriteTo(output, _repeated_positionInfoList_codec);
  }

  [global::System.Diagnostics.DebuggerNonUserCodeAttribute]
  public int CalculateSize() {
    int size = 0;
    if (ResponseType != global::Quanolor.ApiNext.Dist.GRPCProto.ResponseTypeEnum.UnknownType) {
      // ComputeEnumSize gives the varint length of the number, for example 1 byte for values 0 to
      // 127, and the tag adds 1 byte.
      size += 1 + pb::CodedOutputStream.ComputeEnumSize((int) ResponseType);
    }
    if (DisconnectReason != global::Quanolor.ApiNext.Dist.GRPCProto.DisconnectReasonEnum.UnknownReason) {
      size += 1 + pb::CodedOutputStream.ComputeEnumSize((int) DisconnectReason);
    }
    if (order_ != null) {
      // ComputeMessageSize counts the length prefix plus the order's own CalculateSize, so
      // OrderInfo's size has to be right as well.
      size += 1 + pb::CodedOutputStream.ComputeMessageSize(Order);
    }
    size += positionInfoList_.CalculateSize(_repeated_positionInfoList_codec);
    return size;
  }

  [global::System.Diagnostics.DebuggerNonUserCodeAttribute]
  public void MergeFrom(OrderNotifyResponse other) {
    if (other == null) {
      return;
    }
    if (other.ResponseType != global::Quanolor.ApiNext.Dist.GRPCProto.ResponseTypeEnum.UnknownType) {
      ResponseType = other.ResponseType;
    }
    if (other.DisconnectReason != global::Quanolor.ApiNext.Dist.GRPCProto.DisconnectReasonEnum.UnknownReason) {
      DisconnectReason = other.DisconnectReason;
    }
    if (other.order_ != null) {
      // An existing order is merged field by field with the incoming one instead of being
      // replaced; a missing order is created first so there is something to merge into.
      if (order_ == null) {
        order_ = new global::Quanolor.ApiNext.Dist.GRPCProto.OrderInfo();
      }
      Order.MergeFrom(other.Order);
    }
    // Incoming position entries are appended after the current ones.
    positionInfoList_.Add(other.positionInfoList_);
  }

  [global::System.Diagnostics.DebuggerNonUserCodeAttribute]
  public void MergeFrom(pb::CodedInputStream input) {
    uint tag;
    while ((tag = input.ReadTag()) != 0) {
    switch(tag) {
        default:
          input.SkipLastField();
          break;
        case 8: {
          // The int that is read is cast straight to the enum, so a number with no named member is
          // kept as that number and is not mapped to UnknownType.
          responseType_ = (global::Quanolor.ApiNext.Dist.GRPCProto.ResponseTypeEnum) input.ReadEnum();
          break;
        }
        case 16: {
          disconnectReason_ = (global::Quanolor.ApiNext.Dist.GRPCProto.DisconnectReasonEnum) input.ReadEnum();
          break;
        }
        case 26: {
          // A second occurrence of field 3 merges into the order already read, following the proto
          // rule that repeated singular message fields combine.
          if (order_ == null) {
            order_ = new global::Quanolor.ApiNext.Dist.GRPCProto.OrderInfo();
          }
          input.ReadMessage(order_);
          break;
        }
        case 34: {
          // Each tag-34 record adds one PositionInfo, parsed from its length-delimited bytes.
          positionInfoList_.AddEntriesFrom(input, _repeated_positionInfoList_codec);
          break;
        }
      }
    }
  }

}

/// <summary>
/// Message with an order id and two integer quantities, InitQty and Qty; an empty string and 0 are
/// the defaults and are not written.
/// </summary>
public sealed class OrderClosingInfo : pb::IMessage<OrderClosingInfo> {
  private static readonly pb::MessageParser<OrderClosingInfo> _parser = new pb::MessageParser<OrderClosingInfo>(() => new OrderClosingInfo());
  /// <summary>
  /// Starts as an empty string, not null, so the OrderId.Length checks below always have a string
  /// to test.
  /// </summary>
  private string orderId_ = "";
  [global::System.Diagnostics.DebuggerNonUserCodeAttribute]
  public static pb::MessageParser<OrderClosingInfo> Parser { get { return _parser; } }

  [global::System.Diagnostics.DebuggerNonUserCodeAttribute]
  public static pbr::MessageDescriptor Descriptor {
    // Index 6 selects this message in the descriptor's message list.
    get { return global::Quanolor.ApiNext.Dist.GRPCProto.QuanolorApiNextDistGRPCProtoReflection.Descriptor.MessageTypes[6]; }
  }

  [global::System.Diagnostics.DebuggerNonUserCodeAttribute]
  pbr::MessageDescriptor pb::IMessage.Descriptor {
    get { return Descriptor; }
  }

  [global::System.Diagnostics.DebuggerNonUserCodeAttribute]
  public OrderClosingInfo() {
  }

  [global::System.Diagnostics.DebuggerNonUserCodeAttribute]
  public OrderClosingInfo(OrderClosingInfo other) : this() {
    orderId_ = other.orderId_;
    initQty_ = other.initQty_;
    qty_ = other.qty_;
  }

  [global::System.Diagnostics.DebuggerNonUserCodeAttribute]
  public OrderClosingInfo Clone() {
    return new OrderClosingInfo(this);
  }

  /// <summary>Field number for the "OrderId" field.</summary>
  public const int OrderIdFieldNumber = 1;
  [global::System.Diagnostics.DebuggerNonUserCodeAttribute]
  public string OrderId {
    get { return orderId_; }
    set {
      // CheckNotNull throws ArgumentNullException on null, which keeps the field non-null; assign
      // an empty string to clear it.
      orderId_ = pb::ProtoPreconditions.CheckNotNull(value, "value");
    }
  }

  /// <summary>Field number for the "InitQty" field.</summary>
  public const int InitQtyFieldNumber = 2;
  private int initQty_;
  [global::System.Diagnostics.DebuggerNonUserCodeAttribute]
  public int InitQty {
    get { return initQty_; }
    set {
      initQty_ = value;
    }
  }

  /// <summary>Field number for the "Qty" field.</summary>
  public const int QtyFieldNumber = 3;
  private int qty_;
  [global::System.Diagnostics.DebuggerNonUserCodeAttribute]
  public int Qty {
    get { return qty_; }
    set {
      qty_ = value;
    }
  }

  [global::System.Diagnostics.DebuggerNonUserCodeAttribute]
  public override bool Equals(object other) {
    return Equals(other as OrderClosingInfo);
  }

  [global::System.Diagnostics.DebuggerNonUserCodeAttribute]
  public bool Equals(OrderClosingInfo other) {
    if (ReferenceEquals(other, null)) {
      return false;
    }
    if (ReferenceEquals(other, this)) {
      return true;
    }
    // String != compares content here, not references.
    if (OrderId != other.OrderId) return false;
    if (InitQty != other.InitQty) return false;
    if (Qty != other.Qty) return false;
    return true;
  }

  [global::System.Diagnostics.DebuggerNonUserCodeAttribute]
  public override int GetHashCode() {
    int hash = 1;
    if (OrderId.Length != 0) hash ^= OrderId.GetHashCode();
    if (InitQty != 0) hash ^= InitQty.GetHashCode();
    if (Qty != 0) hash ^= Qty.GetHashCode();
    return hash;
  }

  [global::System.Diagnostics.DebuggerNonUserCodeAttribute]
  public override string ToString() {
    return pb::JsonFormatter.ToDiagnosticString(this);
  }

  [global::System.Diagnostics.DebuggerNonUserCodeAttribute]
  public void WriteTo(pb::CodedOutputStream output) {
    if (OrderId.Length != 0) {
      // 10 is field 1, length-delimited: the string goes out as UTF-8 bytes after a varint byte
      // count.
      output.WriteRawTag(10);
      output.WriteString(OrderId);
    }
    if (InitQty != 0) {
      output.WriteRawTag(16);
      // WriteInt32 uses a plain varint, so a negative quantity takes ten bytes on the wire.
      output.WriteInt32(InitQty);
    }
    if (Qty != 0) {
      output.WriteRawTag(24);
      output.WriteInt32(Qty);
    }
  }

  [global::System.Diagnostics.DebuggerNonUserCodeAttribute]
  public int CalculateSize() {
    int size = 0;
    if (OrderId.Length != 0) {
      // Example: OrderId "A1" costs 1 tag byte + 1 length byte + 2 UTF-8 bytes = 4 bytes, and Qty
      // 300 then adds 1 + 2 = 3 bytes, for 7 in total.
      size += 1 + pb::CodedOutputStream.ComputeStringSize(OrderId);
    }
    if (InitQty != 0) {
      size += 1 + pb::CodedOutputStream.ComputeInt32Size(InitQty);
    }
    if (Qty != 0) {
      size += 1 + pb::CodedOutputStream.ComputeInt32Size(Qty);
    }
    return size;
  }

  [global::System.Diagnostics.DebuggerNonUserCodeAttribute]
  public void MergeFrom(OrderClosingInfo other) {
    if (other == null) {
      return;
    }
    // An empty id or a zero quantity in the source counts as unset and leaves this instance's
    // value in place.
    if (other.OrderId.Length != 0) {
      OrderId = other.OrderId;
    }
    if (other.InitQty != 0) {
      InitQty = other.InitQty;
    }
    if (other.Qty != 0) {
      Qty = other.Qty;
    }
  }

  [global::System.Diagnostics.DebuggerNonUserCodeAttribute]
  public void MergeFrom(pb::CodedInputStream input) {
    uint tag;
    while ((tag = input.ReadTag()) != 0) {
    switch(tag) {
        default:
          input.SkipLastField();
          break;
        case 10: {
          // Goes through the property, so the not-null rule holds for parsed values too; a
          // repeated field number overwrites, so the last value wins.
          OrderId = input.ReadString();
          break;
        }
        case 16: {
          InitQty = input.ReadInt32();
          break;
        }
        case 24: {
          Qty = input.ReadInt32();
          break;
        }
      }
    }
  }

}

/// <summary>
/// Message for a closed execution: order and execution ids, a quantity, a price and four commission
/// amounts, all stored as 32-bit floats.
/// </summary>
public sealed class OrderClosedInfo : pb::IMessage<OrderClosedInfo> {
  private static readonly pb::MessageParser<OrderClosedInfo> _parser = new pb::MessageParser<OrderClosedInfo>(() => new OrderClosedInfo());
  /// <summary>
  /// Both ids start empty instead of null, for the same Length checks as in OrderClosingInfo.
  /// </summary>
  private string orderId_ = "";
  private string executionId_ = "";
  [global::System.Diagnostics.DebuggerNonUserCodeAttribute]
  public static pb::MessageParser<OrderClosedInfo> Parser { get { return _parser; } }

  [global::System.Diagnostics.DebuggerNonUserCodeAttribute]
  public static pbr::MessageDescriptor Descriptor {
    // Index 7 selects this message in the descriptor's message list.
    get { return global::Quanolor.ApiNext.Dist.GRPCProto.QuanolorApiNextDistGRPCProtoReflection.Descriptor.MessageTypes[7]; }
  }

  [global::System.Diagnostics.DebuggerNonUserCodeAttribute]
  pbr::MessageDescriptor pb::IMessage.Descriptor {
    get { return Descriptor; }
  }

  [global::System.Diagnostics.DebuggerNonUserCodeAttribute]
  public OrderClosedInfo() {
  }

  [global::System.Diagnostics.DebuggerNonUserCodeAttribute]
  public OrderClosedInfo(OrderClosedInfo other) : this() {
    // Every field is a string or a value type, so copying field by field gives a full copy that
    // shares nothing that can change.
    orderId_ = other.orderId_;
    qty_ = other.qty_;
    price_ = other.price_;
    executionId_ = other.executionId_;
    openCommission_ = other.openCommission_;
    openCommissionTax_ = other.openCommissionTax_;
    commission_ = other.commission_;
    commissionTax_ = other.commissionTax_;
  }

  [global::System.Diagnostics.DebuggerNonUserCodeAttribute]
  public OrderClosedInfo Clone() {
    return new OrderClosedInfo(this);
  }

  /// <summary>Field number for the "OrderId" field.</summary>
  public const int OrderIdFieldNumber = 1;
  [global::System.Diagnostics.DebuggerNonUserCodeAttribute]
  public string OrderId {
    get { return orderId_; }
    set {
      orderId_ = pb::ProtoPreconditions.CheckNotNull(value, "value");
    }
  }

  /// <summary>Field number for the "Qty" field.</summary>
  public const int QtyFieldNumber = 2;
  private int qty_;
  [global::System.Diagnostics.DebuggerNonUserCodeAttribute]
  public int Qty {
    get { return qty_; }
    set {
      qty_ = value;
    }
  }

  /// <summary>Field number for the "Price" field.</summary>
  public const int PriceFieldNumber = 3;
  /// <summary>
  /// A float is single precision, so a price keeps about seven significant digits; on the wire it
  /// takes 4 fixed bytes.
  /// </summary>
  private float price_;
  [global::System.Diagnostics.DebuggerNonUserCodeAttribute]
  public float Price {
    get { return price_; }
    set {
      price_ = value;
    }
  }

  /// <summary>Field number for the "ExecutionId" field.</summary>
  public const int ExecutionIdFieldNumber = 4;
  [global::System.Diagnostics.DebuggerNonUserCodeAttribute]
  public string ExecutionId {
    get { return executionId_; }
    set {
      executionId_ = pb::ProtoPreconditions.CheckNotNull(value, "value");
    }
  }

  /// <summary>Field number for the "OpenCommission" field.</summary>
  public const int OpenCommissionFieldNumber = 5;
  private float openCommission_;
  [global::System.Diagnostics.DebuggerNonUserCodeAttribute]
  public float OpenCommission {
    get { return openCommission_; }
    set {
      openCommission_ = value;
    }
  }

  /// <summary>Field number for the "OpenCommissionTax" field.</summary>
  public const int OpenCommissionTaxFieldNumber = 6;
  private float openCommissionTax_;
  [global::System.Diagnostics.DebuggerNonUserCodeAttribute]
  public float OpenCommissionTax {
    get { return openCommissionTax_; }
    set {
      openCommissionTax_ = value;
    }
  }

  /// <summary>Field number for the "Commission" field.</summary>
  public const int CommissionFieldNumber = 7;
  private float commission_;
  [global::System.Diagnostics.DebuggerNonUserCodeAttribute]
  public float Commission {
    get { return commission_; }
    set {
      commission_ = value;
    }
  }

  /// <summary>Field number for the "CommissionTax" field.</summary>
  public const int CommissionTaxFieldNumber = 8;
  private float commissionTax_;
  [global::System.Diagnostics.DebuggerNonUserCodeAttribute]
  public float CommissionTax {
    get { return commissionTax_; }
    set {
      commissionTax_ = value;
    }
  }

  [global::System.Diagnostics.DebuggerNonUserCodeAttribute]
  public override bool Equals(object other) {
    return Equals(other as OrderClosedInfo);
  }

  [global::System.Diagnostics.DebuggerNonUserCodeAttribute]
  public bool Equals(OrderClosedInfo other) {
    if (ReferenceEquals(other, null)) {
      return false;
    }
    if (ReferenceEquals(other, this)) {
      return true;
    }
    if (OrderId != other.OrderId) return false;
    if (Qty != other.Qty) return false;
    // Floats compare with !=, so -0 equals 0, and a NaN field makes two distinct instances unequal
    // even when both hold NaN.
    if (Price != other.Price) return false;
    if (ExecutionId != other.ExecutionId) return false;
    if (OpenCommission != other.OpenCommission) return false;
    if (OpenCommissionTax != other.OpenCommissionTax) return false;
    if (Commission != other.Commission) return false;
    if (CommissionTax != other.CommissionTax) return false;
    return true;
  }

  [global::System.Diagnostics.DebuggerNonUserCodeAttribute]
  public override int GetHashCode() {
    int hash = 1;
    if (OrderId.Length != 0) hash ^= OrderId.GetHashCode();
    if (Qty != 0) hash ^= Qty.GetHashCode();
    // The 0F test also skips -0, which compares equal to 0, so the hash stays consistent with
    // Equals in that case.
    if (Price != 0F) hash ^= Price.GetHashCode();
    if (ExecutionId.Length != 0) hash ^= ExecutionId.GetHashCode();
    if (OpenCommission != 0F) hash ^= OpenCommission.GetHashCode();
    if (OpenCommissionTax != 0F) hash ^= OpenCommissionTax.GetHashCode();
    if (Commission != 0F) hash ^= Commission.GetHashCode();
    if (CommissionTax != 0F) hash ^= CommissionTax.GetHashCode();
    return hash;
  }

  [global::System.Diagnostics.DebuggerNonUserCodeAttribute]
  public override string ToString() {
    return pb::JsonFormatter.ToDiagnosticString(this);
  }

  [global::System.Diagnostics.DebuggerNonUserCodeAttribute]
  public void WriteTo(pb::CodedOutputStream output) {
    if (OrderId.Length != 0) {
      output.WriteRawTag(10);
      output.WriteString(OrderId);
    }
    if (Qty != 0) {
      output.WriteRawTag(16);
      output.WriteInt32(Qty);
    }
    if (Price != 0F) {
      // 29 is field 3 with wire type 5, fixed 32-bit (3 << 3 | 5 = 24 + 5); the same rule gives
      // 45, 53, 61 and 69 for fields 5 to 8.
      output.WriteRawTag(29);
      output.WriteFloat(Price);
    }
    if (ExecutionId.Length != 0) {
      // 34 is field 4, length-delimited (4 << 3 | 2).
      output.WriteRawTag(34);
      output.WriteString(ExecutionId);
    }
    if (OpenCommission != 0F) {
      // Commissions of zero are never written, so a reader cannot tell a zero commission from one
      // that was never set.
      output.WriteRawTag(45);
      output.WriteFloat(OpenCommission);
    }
    if (OpenCommissionTax != 0F) {
      output.WriteRawTag(53);
      output.WriteFloat(OpenCommissionTax);
    }
    if (Commission != 0F) {
      output.WriteRawTag(61);
      output.WriteFloat(Commission);
    }
    if (CommissionTax != 0F) {
      output.WriteRawTag(69);
      output.WriteFloat(CommissionTax);
    }
  }

  [global::System.Diagnostics.DebuggerNonUserCodeAttribute]
  public int CalculateSize() {
    int size = 0;
    if (OrderId.Length != 0) {
      size += 1 + pb::CodedOutputStream.ComputeStringSize(OrderId);
    }
    if (Qty != 0) {
      size += 1 + pb::CodedOutputStream.ComputeInt32Size(Qty);
    }
    if (Price != 0F) {
      // A fixed32 float always takes 4 bytes whatever its value, plus the 1-byte tag.
      size += 1 + 4;
    }
    if (ExecutionId.Length != 0) {
      size += 1 + pb::CodedOutputStream.ComputeStringSize(ExecutionId);
    }
    if (OpenCommission != 0F) {
      size += 1 + 4;
    }
    if (OpenCommissionTax != 0F) {
      size += 1 + 4;
    }
    if (Commission != 0F) {
      size += 1 + 4;
    }
    if (CommissionTax != 0F) {
      size += 1 + 4;
    }
    return size;
  }

  [global::System.Diagnostics.DebuggerNonUserCodeAttribute]
  public void MergeFrom(OrderClosedInfo other) {
    if (other == null) {
      return;
    }
    if (other.OrderId.Length != 0) {
      OrderId = other.OrderId;
    }
    if (other.Qty != 0) {
      Qty = other.Qty;
    }
    // A zero in the source, even a real zero price, cannot overwrite a non-zero value here,
    // because zero counts as unset.
    if (other.Price != 0F) {
      Price = other.Price;
    }
    if (other.ExecutionId.Length != 0) {
      ExecutionId = other.ExecutionId;
    }
    if (other.OpenCommission != 0F) {
      OpenCommission = other.OpenCommission;
    }
    if (other.OpenCommissionTax != 0F) {
      OpenCommissionTax = other.OpenCommissionTax;
    }
    if (other.Commission != 0F) {
      Commission = other.Commission;
    }
    if (other.CommissionTax != 0F) {
      CommissionTax = other.CommissionTax;
    }
  }

  [global::System.Diagnostics.DebuggerNonUserCodeAttribute]
  public void MergeFrom(pb::CodedInputStream input) {
    uint tag;
    // The tags must match those in WriteTo; a field sent with a different wire type matches no
    // case and is skipped by the default branch.
    while ((tag = input.ReadTag()) != 0) {
    switch(tag) {
        default:
          input.SkipLastField();
          break;
        case 10: {
          OrderId = input.ReadString();
          break;
        }
        case 16: {
          Qty = input.ReadInt32();
          break;
        }
        case 29: {
          Price = input.ReadFloat();
          break;
        }
        case 34: {
          ExecutionId = input.ReadString();
          break;
        }
        case 45: {
          OpenCommission = input.ReadFloat();
          break;
        }
        case 53: {
          OpenCommissionTax = input.ReadFloat();
          break;
        }
        case 61: {
          Commission = input.ReadFloat();
          break;
        }
        case 69: {
          CommissionTax = input.ReadFloat();
          break;
        }
      }
    }
  }

}

#endregion

}

#endregion Designer generated code
