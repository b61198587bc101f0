/*
 * Defines the trigger-detail message as a protobuf message class holding an ID, type, state, a
 * 64-bit time value, a string record type and a list of TriggerDetailInfo messages; it appears as
 * the element type of OrderDetailInfo.Triggers. Serialization follows the same pattern: fields at
 * their default are skipped, WriteTo and CalculateSize check the same conditions, and
 * MergeFrom(CodedInputStream) dispatches on the raw tag value. Merging from another instance
 * copies only non-default values and appends the detail list.
 */
using pb = global::Google.Protobuf;
using pbc = global::Google.Protobuf.Collections;
using pbr = global::Google.Protobuf.Reflection;
using scg = global::System.Collections.Generic;
namespace Quanolor.ApiNext.Dist.GRPCProto {

  /// <summary>トリガー情報詳細</summary>
  [global::System.Diagnostics.DebuggerDisplayAttribute("{ToString(),nq}")]
  public sealed class TriggerInfo : pb::IMessage<TriggerInfo> {
    /// <summary>
    /// Shared parser used as the element parser by OrderDetailInfo's trigger codec, so nested
    /// triggers are built through MergeFrom(CodedInputStream).
    /// </summary>
    private static readonly pb::MessageParser<TriggerInfo> _parser = new pb::MessageParser<TriggerInfo>(() => new TriggerInfo());

    /// <summary>Field number for the "TriggerId" field.</summary>
    public const int TriggerIdFieldNumber = 1;
    private string triggerId_ = "";
    /// <summary>
    ///トリガー情報ID
    /// </summary>
    public string TriggerId {
      get { return triggerId_; }
      set {
        // Null is rejected with ArgumentNullException, which keeps the Length checks below from
        // dereferencing null.
        triggerId_ = pb::ProtoPreconditions.CheckNotNull(value, "value");
      }
    }

    /// <summary>Field number for the "Type" field.</summary>
    public const int TypeFieldNumber = 2;
    private int type_;
    
    /// <summary>トリガー注文区分</summary>
    public int Type {
      get { return type_; }
      set {
        type_ = value;
      }
    }

    /// <summary>Field number for the "RecType" field.</summary>
    public const int RecTypeFieldNumber = 3;
    /// <summary>
    /// A string here, unlike the int RecType in OrderDetailInfo, so it is written as
    /// length-delimited with tag 26 = (3 &lt;&lt; 3) | 2.
    /// </summary>
    private string recType_ = "";
    
    public string RecType {
      get { return recType_; }
      set {
        recType_ = pb::ProtoPreconditions.CheckNotNull(value, "value");
      }
    }

    /// <summary>Field number for the "State" field.</summary>
    public const int StateFieldNumber = 4;
    private int state_;
    
    public int State {
      get { return state_; }
      set {
        state_ = value;
      }
    }

    /// <summary>Field number for the "BingoTime" field.</summary>
    public const int BingoTimeFieldNumber = 5;
    /// <summary>
    /// A 64-bit value encoded as an int64 varint: 1 byte for 0–127 and 10 bytes for any negative
    /// value.
    /// </summary>
    private long bingoTime_;
    
    public long BingoTime {
      get { return bingoTime_; }
      set {
        bingoTime_ = value;
      }
    }

    /// <summary>Field number for the "TriggerDetails" field.</summary>
    public const int TriggerDetailsFieldNumber = 6;
    /// <summary>
    /// 50 is (6 &lt;&lt; 3) | 2: field 6, length-delimited. Each element is parsed by
    /// TriggerDetailInfo.Parser.
    /// </summary>
    private static readonly pb::FieldCodec<global::Quanolor.ApiNext.Dist.GRPCProto.TriggerDetailInfo> _repeated_triggerDetails_codec
        = pb::FieldCodec.ForMessage(50, global::Quanolor.ApiNext.Dist.GRPCProto.TriggerDetailInfo.Parser);
    private readonly pbc::RepeatedField<global::Quanolor.ApiNext.Dist.GRPCProto.TriggerDetailInfo> triggerDetails_ = new pbc::RepeatedField<global::Quanolor.ApiNext.Dist.GRPCProto.TriggerDetailInfo>();
    
    public pbc::RepeatedField<global::Quanolor.ApiNext.Dist.GRPCProto.TriggerDetailInfo> TriggerDetails {
      get { return triggerDetails_; }
    }

    [global::System.Diagnostics.DebuggerNonUserCodeAttribute]
    public static pb::MessageParser<TriggerInfo> Parser { get { return _parser; } }

    [global::System.Diagnostics.DebuggerNonUserCodeAttribute]
    public static pbr::MessageDescriptor Descriptor {
      // Found at position 11 of the file descriptor's message-type list, one place before
      // OrderDetailInfo's 12.
      get { return global::Quanolor.ApiNext.Dist.GRPCProto.QuanolorApiNextDistGRPCProtoReflection.Descriptor.MessageTypes[11]; }
    }

    [global::System.Diagnostics.DebuggerNonUserCodeAttribute]
    pbr::MessageDescriptor pb::IMessage.Descriptor {
      get { return Descriptor; }
    }

    [global::System.Diagnostics.DebuggerNonUserCodeAttribute]
    public TriggerInfo() {
    }

    [global::System.Diagnostics.DebuggerNonUserCodeAttribute]
    public TriggerInfo(TriggerInfo other) : this() {
      triggerId_ = other.triggerId_;
      type_ = other.type_;
      recType_ = other.recType_;
      state_ = other.state_;
      bingoTime_ = other.bingoTime_;
      // Only the detail list is given a new instance; the other fields are values or immutable
      // strings.
      triggerDetails_ = other.triggerDetails_.Clone();
    }

    [global::System.Diagnostics.DebuggerNonUserCodeAttribute]
    public TriggerInfo Clone() {
      return new TriggerInfo(this);
    }

    [global::System.Diagnostics.DebuggerNonUserCodeAttribute]
    public override bool Equals(object other) {
      return Equals(other as TriggerInfo);
    }

    [global::System.Diagnostics.DebuggerNonUserCodeAttribute]
    public bool Equals(TriggerInfo other) {
      if (ReferenceEquals(other, null)) {
        return false;
      }
      if (ReferenceEquals(other, this)) {
        return true;
      }
      // String comparison with != is ordinal and case-sensitive, so IDs differing only in case are
      // unequal.
      if (TriggerId != other.TriggerId) return false;
      if (Type != other.Type) return false;
      if (RecType != other.RecType) return false;
      if (State != other.State) return false;
      if (BingoTime != other.BingoTime) return false;
      if(!triggerDetails_.Equals(other.triggerDetails_)) return false;
      return true;
    }

    [global::System.Diagnostics.DebuggerNonUserCodeAttribute]
    public override int GetHashCode() {
      // Fields at their default contribute nothing, keeping equal messages at equal hashes. The
      // detail list is always mixed in, even when empty.
      int hash = 1;
      if (TriggerId.Length != 0) hash ^= TriggerId.GetHashCode();
      if (Type != 0) hash ^= Type.GetHashCode();
      if (RecType.Length != 0) hash ^= RecType.GetHashCode();
      if (State != 0) hash ^= State.GetHashCode();
      if (BingoTime != 0L) hash ^= BingoTime.GetHashCode();
      hash ^= triggerDetails_.GetHashCode();
      return hash;
    }

    [global::System.Diagnostics.DebuggerNonUserCodeAttribute]
    public override string ToString() {
      return pb::JsonFormatter.ToDiagnosticString(this);
    }

    [global::System.Diagnostics.DebuggerNonUserCodeAttribute]
    public void WriteTo(pb::CodedOutputStream output) {
      if (TriggerId.Length != 0) {
        output.WriteRawTag(10);
        output.WriteString(TriggerId);
      }
      if (Type != 0) {
        output.WriteRawTag(16);
        output.WriteInt32(Type);
      }
      if (RecType.Length != 0) {
        output.WriteRawTag(26);
        output.WriteString(RecType);
      }
      if (State != 0) {
        output.WriteRawTag(32);
        output.WriteInt32(State);
      }
      // 40 is (5 << 3) | 0, a varint, written only when BingoTime is nonzero.
      if (BingoTime != 0L) {
        output.WriteRawTag(40);
        output.WriteInt64(BingoTime);
      }
      triggerDetails_.WriteTo(output, _repeated_triggerDetails_codec);
    }

    [global::System.Diagnostics.DebuggerNonUserCodeAttribute]
    public int CalculateSize() {
      int size = 0;
      if (TriggerId.Length != 0) {
        // For example, TriggerId "T1" adds 1 + 1 + 2 = 4 bytes. Every tag fits in 1 byte because
        // the largest, 50, is below 128.
        size += 1 + pb::CodedOutputStream.ComputeStringSize(TriggerId);
      }
      if (Type != 0) {
        size += 1 + pb::CodedOutputStream.ComputeInt32Size(Type);
      }
      if (RecType.Length != 0) {
        size += 1 + pb::CodedOutputStream.ComputeStringSize(RecType);
      }
      if (State != 0) {
        size += 1 + pb::CodedOutputStream.ComputeInt32Size(State);
      }
      if (BingoTime != 0L) {
        // ComputeInt64Size matches the WriteInt64 varint length: BingoTime = 100 adds 2 bytes,
        // while a negative value adds 11.
        size += 1 + pb::CodedOutputStream.ComputeInt64Size(BingoTime);
      }
      size += triggerDetails_.CalculateSize(_repeated_triggerDetails_codec);
      return size;
    }

    [global::System.Diagnostics.DebuggerNonUserCodeAttribute]
    public void MergeFrom(TriggerInfo other) {
      if (other == null) {
        return;
      }
      // Only non-empty or nonzero values overwrite, so merging cannot clear TriggerId or RecType
      // back to "".
      if (other.TriggerId.Length != 0) {
        TriggerId = other.TriggerId;
      }
      if (other.Type != 0) {
        Type = other.Type;
      }
      if (other.RecType.Length != 0) {
        RecType = other.RecType;
      }
      if (other.State != 0) {
        State = other.State;
      }
      if (other.BingoTime != 0L) {
        BingoTime = other.BingoTime;
      }
      // Appends the other message's details after the existing ones, so repeated merges accumulate
      // entries.
      triggerDetails_.Add(other.triggerDetails_);
    }

    [global::System.Diagnostics.DebuggerNonUserCodeAttribute]
    public void MergeFrom(pb::CodedInputStream input) {
      uint tag;
      // Stops when ReadTag yields 0 at the end of this message's bounds. Unrecognized tags go to
      // SkipLastField and are discarded.
      while ((tag = input.ReadTag()) != 0) {
        switch(tag) {
          default:
            input.SkipLastField();
            break;
          case 10: {
            TriggerId = input.ReadString();
            break;
          }
          case 16: {
            Type = input.ReadInt32();
            break;
          }
          case 26: {
            RecType = input.ReadString();
            break;
          }
          case 32: {
            State = input.ReadInt32();
            break;
          }
          case 40: {
            BingoTime = input.ReadInt64();
            break;
          }
          // Each tag-50 occurrence appends one TriggerDetailInfo, so details keep their input
          // order.
          case 50: {
            triggerDetails_.AddEntriesFrom(input, _repeated_triggerDetails_codec);
            break;
          }
        }
      }
    }

  }

}
