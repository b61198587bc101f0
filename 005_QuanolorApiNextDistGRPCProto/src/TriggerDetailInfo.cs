/*
 * Holds one conditional-order detail record as a protobuf message of twelve scalar fields (seven
 * strings, one int32 and four floats) and converts it to and from the binary wire format. The
 * static Parser creates an empty instance and fills it through MergeFrom(CodedInputStream). Output
 * goes through CalculateSize and WriteTo, which must agree byte for byte. The fields form a source
 * group (SrcType, SrcId, SrcValue, SrcValue2) and a destination group (DstType, DstId, DstValue,
 * DstValue2), with Sign between them, but the code treats all of them alike and enforces no rule
 * linking them. An empty string or zero is the default, is left off the wire, and is never copied
 * by MergeFrom(TriggerDetailInfo).
 */
#pragma warning disable 1591, 0612, 3021
#region Designer generated code

using pb = global::Google.Protobuf;
using pbc = global::Google.Protobuf.Collections;
using pbr = global::Google.Protobuf.Reflection;
using scg = global::System.Collections.Generic;
namespace Quanolor.ApiNext.Dist.GRPCProto {

  /// <summary>
  /// 条件注文詳細情報
  /// </summary>
  public sealed partial class TriggerDetailInfo : pb::IMessage<TriggerDetailInfo> {
    /// <summary>
    /// Every field number here is 15 or below, so each tag fits in one byte, which is why every tag
    /// size in CalculateSize is 1.
    /// </summary>
    public const int TriggerDetailIdFieldNumber = 1;
    private string triggerDetailId_ = "";
    [global::System.Diagnostics.DebuggerNonUserCodeAttribute]
    public string TriggerDetailId {
      get { return triggerDetailId_; }
      set {
        triggerDetailId_ = pb::ProtoPreconditions.CheckNotNull(value, "value");
      }
    }

    public const int GroupIdFieldNumber = 2;
    /// <summary>
    /// GroupId is the only integer field. It is written as a varint, so small positive values take
    /// one or two bytes while a negative value takes ten, and zero is treated as unset.
    /// </summary>
    private int groupId_;
    [global::System.Diagnostics.DebuggerNonUserCodeAttribute]
    public int GroupId {
      get { return groupId_; }
      set {
        groupId_ = value;
      }
    }

    public const int StateFieldNumber = 3;
    /// <summary>
    /// Strings default to empty rather than null. CheckNotNull in each setter throws on null, which
    /// keeps the .Length reads in WriteTo, CalculateSize, GetHashCode and MergeFrom valid.
    /// </summary>
    private string state_ = "";
    [global::System.Diagnostics.DebuggerNonUserCodeAttribute]
    public string State {
      get { return state_; }
      set {
        state_ = pb::ProtoPreconditions.CheckNotNull(value, "value");
      }
    }

    public const int SrcTypeFieldNumber = 4;
    private string srcType_ = "";
    [global::System.Diagnostics.DebuggerNonUserCodeAttribute]
    public string SrcType {
      get { return srcType_; }
      set {
        srcType_ = pb::ProtoPreconditions.CheckNotNull(value, "value");
      }
    }

    public const int SrcIdFieldNumber = 5;
    private string srcId_ = "";
    [global::System.Diagnostics.DebuggerNonUserCodeAttribute]
    public string SrcId {
      get { return srcId_; }
      set {
        srcId_ = pb::ProtoPreconditions.CheckNotNull(value, "value");
      }
    }

    public const int SrcValueFieldNumber = 6;
    /// <summary>
    /// The float fields travel as fixed four-byte values regardless of magnitude, and both 0F and
    /// -0F count as unset.
    /// </summary>
    private float srcValue_;
    [global::System.Diagnostics.DebuggerNonUserCodeAttribute]
    public float SrcValue {
      get { return srcValue_; }
      set {
        srcValue_ = value;
      }
    }

    public const int SrcValue2FieldNumber = 7;
    private float srcValue2_;
    [global::System.Diagnostics.DebuggerNonUserCodeAttribute]
    public float SrcValue2 {
      get { return srcValue2_; }
      set {
        srcValue2_ = value;
      }
    }

    public const int SignFieldNumber = 8;
    private string sign_ = "";
    [global::System.Diagnostics.DebuggerNonUserCodeAttribute]
    public string Sign {
      get { return sign_; }
      set {
        sign_ = pb::ProtoPreconditions.CheckNotNull(value, "value");
      }
    }

    public const int DstTypeFieldNumber = 9;
    private string dstType_ = "";
    [global::System.Diagnostics.DebuggerNonUserCodeAttribute]
    public string DstType {
      get { return dstType_; }
      set {
        dstType_ = pb::ProtoPreconditions.CheckNotNull(value, "value");
      }
    }

    public const int DstIdFieldNumber = 10;
    private string dstId_ = "";
    [global::System.Diagnostics.DebuggerNonUserCodeAttribute]
    public string DstId {
      get { return dstId_; }
      set {
        dstId_ = pb::ProtoPreconditions.CheckNotNull(value, "value");
      }
    }

    public const int DstValueFieldNumber = 11;
    private float dstValue_;
    [global::System.Diagnostics.DebuggerNonUserCodeAttribute]
    public float DstValue {
      get { return dstValue_; }
      set {
        dstValue_ = value;
      }
    }

    public const int DstValue2FieldNumber = 12;
    private float dstValue2_;
    [global::System.Diagnostics.DebuggerNonUserCodeAttribute]
    public float DstValue2 {
      get { return dstValue2_; }
      set {
        dstValue2_ = value;
      }
    }

    [global::System.Diagnostics.DebuggerNonUserCodeAttribute]
    public static pb::MessageParser<TriggerDetailInfo> Parser { get { return _parser; } }

    [global::System.Diagnostics.DebuggerNonUserCodeAttribute]
    public static pbr::MessageDescriptor Descriptor {
      // Index 10 selects the eleventh message type in the reflection class's file descriptor,
      // looked up by position.
      get { return QuanolorApiNextDistGRPCProtoReflection.Descriptor.MessageTypes[10]; }
    }

    [global::System.Diagnostics.DebuggerNonUserCodeAttribute]
    pbr::MessageDescriptor pb::IMessage.Descriptor {
      get { return Descriptor; }
    }

    private static readonly pb::MessageParser<TriggerDetailInfo> _parser = new pb::MessageParser<TriggerDetailInfo>(() => new TriggerDetailInfo());

    [global::System.Diagnostics.DebuggerNonUserCodeAttribute]
    public TriggerDetailInfo() {
    }

    /// <summary>
    /// Assigns the backing fields directly without the setter checks. Sharing string references is
    /// harmless because strings are immutable, so Clone yields an independent object.
    /// </summary>
    [global::System.Diagnostics.DebuggerNonUserCodeAttribute]
    public TriggerDetailInfo(TriggerDetailInfo other) : this() {
      triggerDetailId_ = other.triggerDetailId_;
      groupId_ = other.groupId_;
      state_ = other.state_;
      srcType_ = other.srcType_;
      srcId_ = other.srcId_;
      srcValue_ = other.srcValue_;
      srcValue2_ = other.srcValue2_;
      sign_ = other.sign_;
      dstType_ = other.dstType_;
      dstId_ = other.dstId_;
      dstValue_ = other.dstValue_;
      dstValue2_ = other.dstValue2_;
    }

    [global::System.Diagnostics.DebuggerNonUserCodeAttribute]
    public TriggerDetailInfo Clone() {
      return new TriggerDetailInfo(this);
    }

    [global::System.Diagnostics.DebuggerNonUserCodeAttribute]
    public override bool Equals(object other) {
      return Equals(other as TriggerDetailInfo);
    }

    /// <summary>
    /// After the null and same-reference shortcuts, all twelve fields are compared by value. The
    /// floats use ==, so 0F equals -0F and NaN never matches.
    /// </summary>
    [global::System.Diagnostics.DebuggerNonUserCodeAttribute]
    public bool Equals(TriggerDetailInfo other) {
      if (ReferenceEquals(other, null)) {
        return false;
      }
      if (ReferenceEquals(other, this)) {
        return true;
      }
      if (TriggerDetailId != other.TriggerDetailId) return false;
      if (GroupId != other.GroupId) return false;
      if (State != other.State) return false;
      if (SrcType != other.SrcType) return false;
      if (SrcId != other.SrcId) return false;
      if (SrcValue != other.SrcValue) return false;
      if (SrcValue2 != other.SrcValue2) return false;
      if (Sign != other.Sign) return false;
      if (DstType != other.DstType) return false;
      if (DstId != other.DstId) return false;
      if (DstValue != other.DstValue) return false;
      if (DstValue2 != other.DstValue2) return false;
      return true;
    }

    /// <summary>
    /// Starts at 1 and XORs in the hash of each non-default field. An all-default message therefore
    /// hashes to 1, and skipping defaults keeps hashes consistent with Equals.
    /// </summary>
    [global::System.Diagnostics.DebuggerNonUserCodeAttribute]
    public override int GetHashCode() {
      int hash = 1;
      if (TriggerDetailId.Length != 0) hash ^= TriggerDetailId.GetHashCode();
      if (GroupId != 0) hash ^= GroupId.GetHashCode();
      if (State.Length != 0) hash ^= State.GetHashCode();
      if (SrcType.Length != 0) hash ^= SrcType.GetHashCode();
      if (SrcId.Length != 0) hash ^= SrcId.GetHashCode();
      if (SrcValue != 0F) hash ^= SrcValue.GetHashCode();
      if (SrcValue2 != 0F) hash ^= SrcValue2.GetHashCode();
      if (Sign.Length != 0) hash ^= Sign.GetHashCode();
      if (DstType.Length != 0) hash ^= DstType.GetHashCode();
      if (DstId.Length != 0) hash ^= DstId.GetHashCode();
      if (DstValue != 0F) hash ^= DstValue.GetHashCode();
      if (DstValue2 != 0F) hash ^= DstValue2.GetHashCode();
      return hash;
    }

    [global::System.Diagnostics.DebuggerNonUserCodeAttribute]
    public override string ToString() {
      return pb::JsonFormatter.ToDiagnosticString(this);
    }

    /// <summary>
    /// Writes the non-default fields in ascending field-number order, each as a one-byte tag
    /// followed by the value.
    /// </summary>
    [global::System.Diagnostics.DebuggerNonUserCodeAttribute]
    public void WriteTo(pb::CodedOutputStream output) {
      if (TriggerDetailId.Length != 0) {
        output.WriteRawTag(10);
        output.WriteString(TriggerDetailId);
      }
      if (GroupId != 0) {
        // Tag 16 is field 2 times 8 plus wire type 0, the varint used for int32.
        output.WriteRawTag(16);
        output.WriteInt32(GroupId);
      }
      if (State.Length != 0) {
        output.WriteRawTag(26);
        output.WriteString(State);
      }
      if (SrcType.Length != 0) {
        output.WriteRawTag(34);
        output.WriteString(SrcType);
      }
      if (SrcId.Length != 0) {
        output.WriteRawTag(42);
        output.WriteString(SrcId);
      }
      if (SrcValue != 0F) {
        // Tag 53 is 6·8 + 5, where wire type 5 is the fixed 32-bit encoding of a float.
        output.WriteRawTag(53);
        output.WriteFloat(SrcValue);
      }
      if (SrcValue2 != 0F) {
        output.WriteRawTag(61);
        output.WriteFloat(SrcValue2);
      }
      if (Sign.Length != 0) {
        // Tag 66 is 8·8 + 2, where wire type 2 marks a length-delimited string.
        output.WriteRawTag(66);
        output.WriteString(Sign);
      }
      if (DstType.Length != 0) {
        output.WriteRawTag(74);
        output.WriteString(DstType);
      }
      if (DstId.Length != 0) {
        output.WriteRawTag(82);
        output.WriteString(DstId);
      }
      if (DstValue != 0F) {
        output.WriteRawTag(93);
        output.WriteFloat(DstValue);
      }
      if (DstValue2 != 0F) {
        // Tag 101 is 12·8 + 5, and this is the last field written.
        output.WriteRawTag(101);
        output.WriteFloat(DstValue2);
      }
    }

    /// <summary>
    /// Must return the exact length WriteTo emits. Example: TriggerDetailId "T1" and SrcValue 1.5F,
    /// with everything else at default, gives (1 tag + 1 length + 2 bytes) + (1 tag + 4 bytes) = 9
    /// bytes.
    /// </summary>
    [global::System.Diagnostics.DebuggerNonUserCodeAttribute]
    public int CalculateSize() {
      int size = 0;
      if (TriggerDetailId.Length != 0) {
        size += 1 + pb::CodedOutputStream.ComputeStringSize(TriggerDetailId);
      }
      if (GroupId != 0) {
        size += 1 + pb::CodedOutputStream.ComputeInt32Size(GroupId);
      }
      if (State.Length != 0) {
        size += 1 + pb::CodedOutputStream.ComputeStringSize(State);
      }
      if (SrcType.Length != 0) {
        size += 1 + pb::CodedOutputStream.ComputeStringSize(SrcType);
      }
      if (SrcId.Length != 0) {
        size += 1 + pb::CodedOutputStream.ComputeStringSize(SrcId);
      }
      if (SrcValue != 0F) {
        size += 1 + 4;
      }
      if (SrcValue2 != 0F) {
        size += 1 + 4;
      }
      if (Sign.Length != 0) {
        size += 1 + pb::CodedOutputStream.ComputeStringSize(Sign);
      }
      if (DstType.Length != 0) {
        size += 1 + pb::CodedOutputStream.ComputeStringSize(DstType);
      }
      if (DstId.Length != 0) {
        size += 1 + pb::CodedOutputStream.ComputeStringSize(DstId);
      }
      if (DstValue != 0F) {
        size += 1 + 4;
      }
      if (DstValue2 != 0F) {
        size += 1 + 4;
      }
      return size;
    }

    /// <summary>
    /// Copies each non-default field from other and keeps the current value elsewhere, and a null
    /// other is ignored. A field cannot be cleared this way, because its empty or zero source value
    /// is skipped.
    /// </summary>
    [global::System.Diagnostics.DebuggerNonUserCodeAttribute]
    public void MergeFrom(TriggerDetailInfo other) {
      if (other == null) {
        return;
      }
      if (other.TriggerDetailId.Length != 0) {
        TriggerDetailId = other.TriggerDetailId;
      }
      if (other.GroupId != 0) {
        GroupId = other.GroupId;
      }
      if (other.State.Length != 0) {
        State = other.State;
      }
      if (other.SrcType.Length != 0) {
        SrcType = other.SrcType;
      }
      if (other.SrcId.Length != 0) {
        SrcId = other.SrcId;
      }
      if (other.SrcValue != 0F) {
        SrcValue = other.SrcValue;
      }
      if (other.SrcValue2 != 0F) {
        SrcValue2 = other.SrcValue2;
      }
      if (other.Sign.Length != 0) {
        Sign = other.Sign;
      }
      if (other.DstType.Length != 0) {
        DstType = other.DstType;
      }
      if (other.DstId.Length != 0) {
        DstId = other.DstId;
      }
      if (other.DstValue != 0F) {
        DstValue = other.DstValue;
      }
      if (other.DstValue2 != 0F) {
        DstValue2 = other.DstValue2;
      }
    }

    /// <summary>
    /// Reads tags until ReadTag returns 0 at the end of input, and the last occurrence of a
    /// repeated field wins. Fields absent from the input keep their current values, so parsing into
    /// a fresh instance is what yields only the encoded data.
    /// </summary>
    [global::System.Diagnostics.DebuggerNonUserCodeAttribute]
    public void MergeFrom(pb::CodedInputStream input) {
      uint tag;
      while ((tag = input.ReadTag()) != 0) {
        switch(tag) {
          default:
            // Tags not listed below are skipped and discarded, so they do not survive a later
            // WriteTo.
            input.SkipLastField();
            break;
          case 10: {
            TriggerDetailId = input.ReadString();
            break;
          }
          case 16: {
            GroupId = input.ReadInt32();
            break;
          }
          case 26: {
            State = input.ReadString();
            break;
          }
          case 34: {
            SrcType = input.ReadString();
            break;
          }
          case 42: {
            SrcId = input.ReadString();
            break;
          }
          // A float field that arrives with a different wire type has a different tag value, so it
          // falls into default and is skipped rather than misread.
          case 53: {
            SrcValue = input.ReadFloat();
            break;
          }
          case 61: {
            SrcValue2 = input.ReadFloat();
            break;
          }
          case 66: {
            Sign = input.ReadString();
            break;
          }
          case 74: {
            DstType = input.ReadString();
            break;
          }
          case 82: {
            DstId = input.ReadString();
            break;
          }
          case 93: {
            DstValue = input.ReadFloat();
            break;
          }
          case 101: {
            DstValue2 = input.ReadFloat();
            break;
          }
        }
      }
    }
  }
}
#endregion
