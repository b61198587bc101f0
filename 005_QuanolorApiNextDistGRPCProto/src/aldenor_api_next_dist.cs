/*
 * Defines four Google.Protobuf message classes for a quotes exchange. QuotesRequest pairs a
 * command with a list of QuotesTicket entries (symbol, exchange, element group, requested element
 * ids). QuotesResponse carries a response type, a disconnect reason, a count and a list of
 * QuotesElementData records (symbol, exchange, element id, string value, start tick). Every class
 * follows one pattern: private fields start at proto3 defaults, WriteTo and CalculateSize skip
 * those defaults, one MergeFrom overload merges another instance and the other parses wire bytes,
 * and Equals and GetHashCode compare by value. Nested messages travel through static FieldCodec
 * instances whose tags must match the parse switch cases.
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
  /// サーバに接続して行う、銘柄登録
  /// </summary>
  public sealed class QuotesTicket : pb::IMessage<QuotesTicket> {
    /// <summary>
    /// Each parse calls the factory lambda for a fresh empty instance, so parsed messages never
    /// share state; QuotesRequest's ticket codec also parses nested tickets through this parser.
    /// </summary>
    private static readonly pb::MessageParser<QuotesTicket> _parser = new pb::MessageParser<QuotesTicket>(() => new QuotesTicket());
    /// <summary>
    /// The debugger treats members marked this way as non-user code and steps over them.
    /// </summary>
    [global::System.Diagnostics.DebuggerNonUserCodeAttribute]
    public static pb::MessageParser<QuotesTicket> Parser { get { return _parser; } }

    [global::System.Diagnostics.DebuggerNonUserCodeAttribute]
    public static pbr::MessageDescriptor Descriptor {
      // Position 0 in the shared file descriptor's message list; QuotesRequest, QuotesElementData
      // and QuotesResponse use 1, 2 and 3, so these indexes must follow the schema's message order
      // or reflection and JSON output would use the wrong field layout.
      get { return global::Quanolor.ApiNext.Dist.GRPCProto.QuanolorApiNextDistGRPCProtoReflection.Descriptor.MessageTypes[0]; }
    }

    [global::System.Diagnostics.DebuggerNonUserCodeAttribute]
    pbr::MessageDescriptor pb::IMessage.Descriptor {
      // The explicit interface member returns the same static descriptor, so code that holds only
      // an IMessage can still reach it.
      get { return Descriptor; }
    }

    [global::System.Diagnostics.DebuggerNonUserCodeAttribute]
    public QuotesTicket() {
    }
    /// <summary>
    /// Strings and enums are immutable, so plain assignment gives an independent copy; only the
    /// repeated list is cloned, so adding to the copy's list leaves the original's list unchanged.
    /// </summary>
    [global::System.Diagnostics.DebuggerNonUserCodeAttribute]
    public QuotesTicket(QuotesTicket other) : this() {
      symbol_ = other.symbol_;
      exchange_ = other.exchange_;
      elementGroup_ = other.elementGroup_;
      elementIdList_ = other.elementIdList_.Clone();
    }

    [global::System.Diagnostics.DebuggerNonUserCodeAttribute]
    public QuotesTicket Clone() {
      return new QuotesTicket(this);
    }

    /// <summary>Field number for the "symbol" field.</summary>
    public const int SymbolFieldNumber = 1;
    /// <summary>
    /// The empty string is the proto3 default and means unset: WriteTo, CalculateSize, GetHashCode
    /// and MergeFrom all test Length != 0, so an empty symbol is never sent and never overwrites
    /// another value during a merge.
    /// </summary>
    private string symbol_ = "";
    [global::System.Diagnostics.DebuggerNonUserCodeAttribute]
    public string Symbol {
      get { return symbol_; }
      set {
        // A null value throws ArgumentNullException; assign "" to clear the field instead.
        symbol_ = pb::ProtoPreconditions.CheckNotNull(value, "value");
      }
    }

    /// <summary>Field number for the "exchange" field.</summary>
    public const int ExchangeFieldNumber = 2;
    /// <summary>
    /// UnknownExchange is the default and counts as unset; parsing casts the raw int without a
    /// range check, so this field can also hold numbers that no enum member names.
    /// </summary>
    private global::Quanolor.ApiNext.Dist.GRPCProto.ExchangeEnum exchange_ = global::Quanolor.ApiNext.Dist.GRPCProto.ExchangeEnum.UnknownExchange;
    [global::System.Diagnostics.DebuggerNonUserCodeAttribute]
    public global::Quanolor.ApiNext.Dist.GRPCProto.ExchangeEnum Exchange {
      get { return exchange_; }
      set {
        exchange_ = value;
      }
    }

    /// <summary>Field number for the "elementGroup" field.</summary>
    public const int ElementGroupFieldNumber = 3;
    private global::Quanolor.ApiNext.Dist.GRPCProto.ElementGroupEnum elementGroup_ = global::Quanolor.ApiNext.Dist.GRPCProto.ElementGroupEnum.UnknownElementGroup;
    [global::System.Diagnostics.DebuggerNonUserCodeAttribute]
    public global::Quanolor.ApiNext.Dist.GRPCProto.ElementGroupEnum ElementGroup {
      get { return elementGroup_; }
      set {
        elementGroup_ = value;
      }
    }

    /// <summary>Field number for the "elementIdList" field.</summary>
    public const int ElementIdListFieldNumber = 4;
    /// <summary>
    /// Tag 34 is (4 &lt;&lt; 3) | 2, field 4 with the length-delimited wire type, so the ids are
    /// written as one packed block: tag, byte length, then each id as a varint. The lambdas convert
    /// between the enum and its int.
    /// </summary>
    private static readonly pb::FieldCodec<global::Quanolor.ApiNext.Dist.GRPCProto.ElementIdEnum> _repeated_elementIdList_codec
        = pb::FieldCodec.ForEnum(34, x => (int) x, x => (global::Quanolor.ApiNext.Dist.GRPCProto.ElementIdEnum) x);
    /// <summary>
    /// Readonly with no setter: callers change the list in place with Add or Clear and cannot
    /// replace it, so it is never null.
    /// </summary>
    private readonly pbc::RepeatedField<global::Quanolor.ApiNext.Dist.GRPCProto.ElementIdEnum> elementIdList_ = new pbc::RepeatedField<global::Quanolor.ApiNext.Dist.GRPCProto.ElementIdEnum>();
    [global::System.Diagnostics.DebuggerNonUserCodeAttribute]
    public pbc::RepeatedField<global::Quanolor.ApiNext.Dist.GRPCProto.ElementIdEnum> ElementIdList {
      get { return elementIdList_; }
    }

    [global::System.Diagnostics.DebuggerNonUserCodeAttribute]
    public override bool Equals(object other) {
      // The `as` cast yields null for null or for any other type, and the typed overload then
      // returns false.
      return Equals(other as QuotesTicket);
    }

    [global::System.Diagnostics.DebuggerNonUserCodeAttribute]
    public bool Equals(QuotesTicket other) {
      if (ReferenceEquals(other, null)) {
        return false;
      }
      if (ReferenceEquals(other, this)) {
        return true;
      }
      // Fields are compared in declaration order and the first mismatch ends the check; the string
      // != operator compares ordinally, so case differences count.
      if (Symbol != other.Symbol) return false;
      if (Exchange != other.Exchange) return false;
      if (ElementGroup != other.ElementGroup) return false;
      // RepeatedField equality checks count and each element in order, so the lists [A, B] and [B,
      // A] make two tickets unequal.
      if(!elementIdList_.Equals(other.elementIdList_)) return false;
      return true;
    }

    [global::System.Diagnostics.DebuggerNonUserCodeAttribute]
    public override int GetHashCode() {
      // Starts at 1 and XORs in the hash of each non-default field; an all-default ticket with an
      // empty list hashes to 1 XOR the empty list's hash.
      int hash = 1;
      if (Symbol.Length != 0) hash ^= Symbol.GetHashCode();
      if (Exchange != global::Quanolor.ApiNext.Dist.GRPCProto.ExchangeEnum.UnknownExchange) hash ^= Exchange.GetHashCode();
      if (ElementGroup != global::Quanolor.ApiNext.Dist.GRPCProto.ElementGroupEnum.UnknownElementGroup) hash ^= ElementGroup.GetHashCode();
      hash ^= elementIdList_.GetHashCode();
      return hash;
    }

    [global::System.Diagnostics.DebuggerNonUserCodeAttribute]
    public override string ToString() {
      // Produces JSON text for logs and debugging; it is not the binary wire form that WriteTo
      // produces.
      return pb::JsonFormatter.ToDiagnosticString(this);
    }

    /// <summary>
    /// Each raw tag is (field number &lt;&lt; 3) | wire type: 10 is field 1 length-delimited, 16 is
    /// field 2 varint and 24 is field 3 varint. Fields are written in ascending number order, and
    /// the bytes must total exactly what CalculateSize returns.
    /// </summary>
    [global::System.Diagnostics.DebuggerNonUserCodeAttribute]
    public void WriteTo(pb::CodedOutputStream output) {
      // Skipping a default is lossless, because a reader that finds no field 1 leaves Symbol at ""
      // anyway.
      if (Symbol.Length != 0) {
        output.WriteRawTag(10);
        output.WriteString(Symbol);
      }
      if (Exchange != global::Quanolor.ApiNext.Dist.GRPCProto.ExchangeEnum.UnknownExchange) {
        output.WriteRawTag(16);
        output.WriteEnum((int) Exchange);
      }
      if (ElementGroup != global::Quanolor.ApiNext.Dist.GRPCProto.ElementGroupEnum.UnknownElementGroup) {
        output.WriteRawTag(24);
        output.WriteEnum((int) ElementGroup);
      }
      // An empty list writes nothing; otherwise the codec writes tag 34, the byte length and the
      // packed ids.
      elementIdList_.WriteTo(output, _repeated_elementIdList_codec);
    }

    [global::System.Diagnostics.DebuggerNonUserCodeAttribute]
    public int CalculateSize() {
      // Every single field here costs one tag byte, because field numbers 1 to 15 always fit a
      // one-byte tag. Example: Symbol "ABC" adds 1 tag + 1 length + 3 UTF-8 bytes = 5, and
      // Exchange with value 2 adds 1 + 1 = 2, giving 7.
      int size = 0;
      if (Symbol.Length != 0) {
        size += 1 + pb::CodedOutputStream.ComputeStringSize(Symbol);
      }
      if (Exchange != global::Quanolor.ApiNext.Dist.GRPCProto.ExchangeEnum.UnknownExchange) {
        // A negative enum value is sign-extended to a 10-byte varint, so it costs 11 bytes with
        // its tag.
        size += 1 + pb::CodedOutputStream.ComputeEnumSize((int) Exchange);
      }
      if (ElementGroup != global::Quanolor.ApiNext.Dist.GRPCProto.ElementGroupEnum.UnknownElementGroup) {
        size += 1 + pb::CodedOutputStream.ComputeEnumSize((int) ElementGroup);
      }
      // Covers the packed block's tag, length prefix and element bytes, and is 0 for an empty
      // list.
      size += elementIdList_.CalculateSize(_repeated_elementIdList_codec);
      return size;
    }

    /// <summary>
    /// Scalars are copied only when the other message's value is non-default, so a merge can never
    /// reset a field to "" or to an Unknown value; list entries are appended, so [A] merged with
    /// [B] gives [A, B].
    /// </summary>
    [global::System.Diagnostics.DebuggerNonUserCodeAttribute]
    public void MergeFrom(QuotesTicket other) {
      // Merging null does nothing and does not throw.
      if (other == null) {
        return;
      }
      if (other.Symbol.Length != 0) {
        Symbol = other.Symbol;
      }
      if (other.Exchange != global::Quanolor.ApiNext.Dist.GRPCProto.ExchangeEnum.UnknownExchange) {
        Exchange = other.Exchange;
      }
      if (other.ElementGroup != global::Quanolor.ApiNext.Dist.GRPCProto.ElementGroupEnum.UnknownElementGroup) {
        ElementGroup = other.ElementGroup;
      }
      elementIdList_.Add(other.elementIdList_);
    }

    /// <summary>
    /// Reads tags until ReadTag returns 0 at the end of the input or of the current length limit.
    /// When a scalar tag repeats, the last value wins because each case overwrites the field.
    /// </summary>
    [global::System.Diagnostics.DebuggerNonUserCodeAttribute]
    public void MergeFrom(pb::CodedInputStream input) {
      uint tag;
      while ((tag = input.ReadTag()) != 0) {
        switch(tag) {
          default:
            // Unrecognized fields are skipped and not kept anywhere, so WriteTo will not write
            // them back out.
            input.SkipLastField();
            break;
          case 10: {
            // Goes through the setter; ReadString returns a string, so the null check passes.
            Symbol = input.ReadString();
            break;
          }
          case 16: {
            // Stores the raw number cast to the enum without a range check, so WriteTo later
            // writes the same number back out.
            exchange_ = (global::Quanolor.ApiNext.Dist.GRPCProto.ExchangeEnum) input.ReadEnum();
            break;
          }
          case 24: {
            elementGroup_ = (global::Quanolor.ApiNext.Dist.GRPCProto.ElementGroupEnum) input.ReadEnum();
            break;
          }
          // Both encodings of field 4 are accepted: 34 for a packed block and 32 for a single
          // unpacked varint. AddEntriesFrom picks the form from the tag and appends to the
          // existing ids.
          case 34:
          case 32: {
            elementIdList_.AddEntriesFrom(input, _repeated_elementIdList_codec);
            break;
          }
        }
      }
    }
  }

  /// <summary>
  /// Request message that pairs one command with a list of tickets; each ticket travels as its own
  /// nested length-delimited message under field 2.
  /// </summary>
  public sealed class QuotesRequest : pb::IMessage<QuotesRequest> {
    private static readonly pb::MessageParser<QuotesRequest> _parser = new pb::MessageParser<QuotesRequest>(() => new QuotesRequest());
    [global::System.Diagnostics.DebuggerNonUserCodeAttribute]
    public static pb::MessageParser<QuotesRequest> Parser { get { return _parser; } }

    [global::System.Diagnostics.DebuggerNonUserCodeAttribute]
    public static pbr::MessageDescriptor Descriptor {
      // Index 1 in the shared descriptor's message list, as described for QuotesTicket.
      get { return global::Quanolor.ApiNext.Dist.GRPCProto.QuanolorApiNextDistGRPCProtoReflection.Descriptor.MessageTypes[1]; }
    }

    [global::System.Diagnostics.DebuggerNonUserCodeAttribute]
    pbr::MessageDescriptor pb::IMessage.Descriptor {
      get { return Descriptor; }
    }

    [global::System.Diagnostics.DebuggerNonUserCodeAttribute]
    public QuotesRequest() {
    }
    [global::System.Diagnostics.DebuggerNonUserCodeAttribute]
    public QuotesRequest(QuotesRequest other) : this() {
      command_ = other.command_;
      // Cloning a list of messages also clones each QuotesTicket, so editing a ticket in the copy
      // leaves the original request unchanged.
      quotesTickets_ = other.quotesTickets_.Clone();
    }

    [global::System.Diagnostics.DebuggerNonUserCodeAttribute]
    public QuotesRequest Clone() {
      return new QuotesRequest(this);
    }

    /// <summary>Field number for the "command" field.</summary>
    public const int CommandFieldNumber = 1;
    /// <summary>
    /// With UnknownCommand, field 1 is not written at all, and a receiver that parses the bytes
    /// sees the same default.
    /// </summary>
    private global::Quanolor.ApiNext.Dist.GRPCProto.QuotesRequestCommandEnum command_ = global::Quanolor.ApiNext.Dist.GRPCProto.QuotesRequestCommandEnum.UnknownCommand;
    [global::System.Diagnostics.DebuggerNonUserCodeAttribute]
    public global::Quanolor.ApiNext.Dist.GRPCProto.QuotesRequestCommandEnum Command {
      get { return command_; }
      set {
        command_ = value;
      }
    }

    /// <summary>Field number for the "quotesTickets" field.</summary>
    public const int QuotesTicketsFieldNumber = 2;
    /// <summary>
    /// Tag 18 is (2 &lt;&lt; 3) | 2. Message lists are never packed: each ticket gets its own tag,
    /// a varint length taken from the ticket's CalculateSize, then the ticket's bytes.
    /// </summary>
    private static readonly pb::FieldCodec<global::Quanolor.ApiNext.Dist.GRPCProto.QuotesTicket> _repeated_quotesTickets_codec
        = pb::FieldCodec.ForMessage(18, global::Quanolor.ApiNext.Dist.GRPCProto.QuotesTicket.Parser);
    private readonly pbc::RepeatedField<global::Quanolor.ApiNext.Dist.GRPCProto.QuotesTicket> quotesTickets_ = new pbc::RepeatedField<global::Quanolor.ApiNext.Dist.GRPCProto.QuotesTicket>();
    [global::System.Diagnostics.DebuggerNonUserCodeAttribute]
    public pbc::RepeatedField<global::Quanolor.ApiNext.Dist.GRPCProto.QuotesTicket> QuotesTickets {
      get { return quotesTickets_; }
    }

    [global::System.Diagnostics.DebuggerNonUserCodeAttribute]
    public override bool Equals(object other) {
      return Equals(other as QuotesRequest);
    }

    [global::System.Diagnostics.DebuggerNonUserCodeAttribute]
    public bool Equals(QuotesRequest other) {
      if (ReferenceEquals(other, null)) {
        return false;
      }
      if (ReferenceEquals(other, this)) {
        return true;
      }
      if (Command != other.Command) return false;
      // Compares the tickets one by one in order, using QuotesTicket.Equals.
      if(!quotesTickets_.Equals(other.quotesTickets_)) return false;
      return true;
    }

    [global::System.Diagnostics.DebuggerNonUserCodeAttribute]
    public override int GetHashCode() {
      int hash = 1;
      if (Command != global::Quanolor.ApiNext.Dist.GRPCProto.QuotesRequestCommandEnum.UnknownCommand) hash ^= Command.GetHashCode();
      // The list hash is always mixed in, even when the list is empty.
      hash ^= quotesTickets_.GetHashCode();
      return hash;
    }

    [global::System.Diagnostics.DebuggerNonUserCodeAttribute]
    public override string ToString() {
      return pb::JsonFormatter.ToDiagnosticString(this);
    }

    [global::System.Diagnostics.DebuggerNonUserCodeAttribute]
    public void WriteTo(pb::CodedOutputStream output) {
      if (Command != global::Quanolor.ApiNext.Dist.GRPCProto.QuotesRequestCommandEnum.UnknownCommand) {
        output.WriteRawTag(8);
        output.WriteEnum((int) Command);
      }
      // Tickets are written in list order, and a parser rebuilds them in the same order.
      quotesTickets_.WriteTo(output, _repeated_quotesTickets_codec);
    }

    [global::System.Diagnostics.DebuggerNonUserCodeAttribute]
    public int CalculateSize() {
      int size = 0;
      if (Command != global::Quanolor.ApiNext.Dist.GRPCProto.QuotesRequestCommandEnum.UnknownCommand) {
        // Example: a command with value 1 adds 1 tag byte + 1 varint byte = 2.
        size += 1 + pb::CodedOutputStream.ComputeEnumSize((int) Command);
      }
      // Each ticket costs 1 tag byte + its varint length + its own size; a ticket holding only
      // Symbol "ABC" is 5 bytes, so its entry costs 1 + 1 + 5 = 7.
      size += quotesTickets_.CalculateSize(_repeated_quotesTickets_codec);
      return size;
    }

    [global::System.Diagnostics.DebuggerNonUserCodeAttribute]
    public void MergeFrom(QuotesRequest other) {
      if (other == null) {
        return;
      }
      if (other.Command != global::Quanolor.ApiNext.Dist.GRPCProto.QuotesRequestCommandEnum.UnknownCommand) {
        Command = other.Command;
      }
      // Tickets from the other request go after the existing ones; the command is copied only when
      // it is not UnknownCommand.
      quotesTickets_.Add(other.quotesTickets_);
    }

    /// <summary>
    /// Same loop as QuotesTicket: tag 8 sets the command, and tag 18 appends tickets.
    /// </summary>
    [global::System.Diagnostics.DebuggerNonUserCodeAttribute]
    public void MergeFrom(pb::CodedInputStream input) {
      uint tag;
      while ((tag = input.ReadTag()) != 0) {
        switch(tag) {
          default:
            input.SkipLastField();
            break;
          case 8: {
            command_ = (global::Quanolor.ApiNext.Dist.GRPCProto.QuotesRequestCommandEnum) input.ReadEnum();
            break;
          }
          case 18: {
            // Each tag-18 entry is parsed with QuotesTicket.Parser and appended, so ticket entries
            // spread through the stream all accumulate.
            quotesTickets_.AddEntriesFrom(input, _repeated_quotesTickets_codec);
            break;
          }
        }
      }
    }
  }

  /// <summary>
  /// A single data record: symbol type, symbol, exchange, element id, a string value and a start
  /// tick. It has no repeated fields, so copying and merging are plain field assignments.
  /// </summary>
  public sealed class QuotesElementData : pb::IMessage<QuotesElementData> {
    private static readonly pb::MessageParser<QuotesElementData> _parser = new pb::MessageParser<QuotesElementData>(() => new QuotesElementData());
    [global::System.Diagnostics.DebuggerNonUserCodeAttribute]
    public static pb::MessageParser<QuotesElementData> Parser { get { return _parser; } }

    [global::System.Diagnostics.DebuggerNonUserCodeAttribute]
    public static pbr::MessageDescriptor Descriptor {
      // Index 2 in the shared descriptor's message list.
      get { return global::Quanolor.ApiNext.Dist.GRPCProto.QuanolorApiNextDistGRPCProtoReflection.Descriptor.MessageTypes[2]; }
    }

    [global::System.Diagnostics.DebuggerNonUserCodeAttribute]
    pbr::MessageDescriptor pb::IMessage.Descriptor {
      get { return Descriptor; }
    }

    [global::System.Diagnostics.DebuggerNonUserCodeAttribute]
    public QuotesElementData() {
    }
    [global::System.Diagnostics.DebuggerNonUserCodeAttribute]
    public QuotesElementData(QuotesElementData other) : this() {
      // All six fields are immutable values, so field-by-field assignment gives a fully
      // independent copy.
      elementSymbolType_ = other.elementSymbolType_;
      symbol_ = other.symbol_;
      exchange_ = other.exchange_;
      elementId_ = other.elementId_;
      value_ = other.value_;
      startTick_ = other.startTick_;
    }

    [global::System.Diagnostics.DebuggerNonUserCodeAttribute]
    public QuotesElementData Clone() {
      return new QuotesElementData(this);
    }

    /// <summary>Field number for the "elementSymbolType" field.</summary>
    public const int ElementSymbolTypeFieldNumber = 1;
    private global::Quanolor.ApiNext.Dist.GRPCProto.ElementSymbolTypeEnum elementSymbolType_ = global::Quanolor.ApiNext.Dist.GRPCProto.ElementSymbolTypeEnum.UnknownSymbolType;
    [global::System.Diagnostics.DebuggerNonUserCodeAttribute]
    public global::Quanolor.ApiNext.Dist.GRPCProto.ElementSymbolTypeEnum ElementSymbolType {
      get { return elementSymbolType_; }
      set {
        elementSymbolType_ = value;
      }
    }

    /// <summary>Field number for the "symbol" field.</summary>
    public const int SymbolFieldNumber = 2;
    private string symbol_ = "";
    [global::System.Diagnostics.DebuggerNonUserCodeAttribute]
    public string Symbol {
      get { return symbol_; }
      set {
        symbol_ = pb::ProtoPreconditions.CheckNotNull(value, "value");
      }
    }

    /// <summary>Field number for the "exchange" field.</summary>
    public const int ExchangeFieldNumber = 3;
    private global::Quanolor.ApiNext.Dist.GRPCProto.ExchangeEnum exchange_ = global::Quanolor.ApiNext.Dist.GRPCProto.ExchangeEnum.UnknownExchange;
    [global::System.Diagnostics.DebuggerNonUserCodeAttribute]
    public global::Quanolor.ApiNext.Dist.GRPCProto.ExchangeEnum Exchange {
      get { return exchange_; }
      set {
        exchange_ = value;
      }
    }

    /// <summary>Field number for the "elementId" field.</summary>
    public const int ElementIdFieldNumber = 4;
    private global::Quanolor.ApiNext.Dist.GRPCProto.ElementIdEnum elementId_ = global::Quanolor.ApiNext.Dist.GRPCProto.ElementIdEnum.UnknownElement;
    [global::System.Diagnostics.DebuggerNonUserCodeAttribute]
    public global::Quanolor.ApiNext.Dist.GRPCProto.ElementIdEnum ElementId {
      get { return elementId_; }
      set {
        elementId_ = value;
      }
    }

    /// <summary>Field number for the "value" field.</summary>
    public const int ValueFieldNumber = 5;
    /// <summary>
    /// Value is carried as text in field 5 with the length-delimited wire type; "" is its unset
    /// state, and null is rejected as it is for Symbol.
    /// </summary>
    private string value_ = "";
    [global::System.Diagnostics.DebuggerNonUserCodeAttribute]
    public string Value {
      get { return value_; }
      set {
        value_ = pb::ProtoPreconditions.CheckNotNull(value, "value");
      }
    }

    /// <summary>Field number for the "startTick" field.</summary>
    public const int StartTickFieldNumber = 6;
    /// <summary>
    /// Zero is the default, so a StartTick of exactly 0 is never written and cannot be told apart
    /// from an absent one; a negative tick encodes as a 10-byte varint.
    /// </summary>
    private long startTick_;
    [global::System.Diagnostics.DebuggerNonUserCodeAttribute]
    public long StartTick {
      get { return startTick_; }
      set {
        startTick_ = value;
      }
    }

    [global::System.Diagnostics.DebuggerNonUserCodeAttribute]
    public override bool Equals(object other) {
      return Equals(other as QuotesElementData);
    }

    [global::System.Diagnostics.DebuggerNonUserCodeAttribute]
    public bool Equals(QuotesElementData other) {
      if (ReferenceEquals(other, null)) {
        return false;
      }
      if (ReferenceEquals(other, this)) {
        return true;
      }
      // Compares all six fields in declaration order and stops at the first difference; strings
      // are compared ordinally.
      if (ElementSymbolType != other.ElementSymbolType) return false;
      if (Symbol != other.Symbol) return false;
      if (Exchange != other.Exchange) return false;
      if (ElementId != other.ElementId) return false;
      if (Value != other.Value) return false;
      if (StartTick != other.StartTick) return false;
      return true;
    }

    [global::System.Diagnostics.DebuggerNonUserCodeAttribute]
    public override int GetHashCode() {
      int hash = 1;
      if (ElementSymbolType != global::Quanolor.ApiNext.Dist.GRPCProto.ElementSymbolTypeEnum.UnknownSymbolType) hash ^= ElementSymbolType.GetHashCode();
      if (Symbol.Length != 0) hash ^= Symbol.GetHashCode();
      if (Exchange != global::Quanolor.ApiNext.Dist.GRPCProto.ExchangeEnum.UnknownExchange) hash ^= Exchange.GetHashCode();
      if (ElementId != global::Quanolor.ApiNext.Dist.GRPCProto.ElementIdEnum.UnknownElement) hash ^= ElementId.GetHashCode();
      if (Value.Length != 0) hash ^= Value.GetHashCode();
      if (StartTick != 0L) hash ^= StartTick.GetHashCode();
      return hash;
    }

    [global::System.Diagnostics.DebuggerNonUserCodeAttribute]
    public override string ToString() {
      return pb::JsonFormatter.ToDiagnosticString(this);
    }

    [global::System.Diagnostics.DebuggerNonUserCodeAttribute]
    public void WriteTo(pb::CodedOutputStream output) {
      // Tags follow (field << 3) | wire type: 8, 24 and 32 are fields 1, 3 and 4 as varints, 18
      // and 42 are fields 2 and 5 as strings, and 48 is field 6 as an int64 varint.
      if (ElementSymbolType != global::Quanolor.ApiNext.Dist.GRPCProto.ElementSymbolTypeEnum.UnknownSymbolType) {
        output.WriteRawTag(8);
        output.WriteEnum((int) ElementSymbolType);
      }
      if (Symbol.Length != 0) {
        output.WriteRawTag(18);
        output.WriteString(Symbol);
      }
      if (Exchange != global::Quanolor.ApiNext.Dist.GRPCProto.ExchangeEnum.UnknownExchange) {
        output.WriteRawTag(24);
        output.WriteEnum((int) Exchange);
      }
      if (ElementId != global::Quanolor.ApiNext.Dist.GRPCProto.ElementIdEnum.UnknownElement) {
        output.WriteRawTag(32);
        output.WriteEnum((int) ElementId);
      }
      if (Value.Length != 0) {
        output.WriteRawTag(42);
        output.WriteString(Value);
      }
      if (StartTick != 0L) {
        output.WriteRawTag(48);
        output.WriteInt64(StartTick);
      }
    }

    [global::System.Diagnostics.DebuggerNonUserCodeAttribute]
    public int CalculateSize() {
      // Example: ElementId 3, Value "12.5" and StartTick 1000 give (1 + 1) + (1 + 1 + 4) + (1 + 2)
      // = 11 bytes; 1000 needs two varint bytes because it exceeds 127.
      int size = 0;
      if (ElementSymbolType != global::Quanolor.ApiNext.Dist.GRPCProto.ElementSymbolTypeEnum.UnknownSymbolType) {
        size += 1 + pb::CodedOutputStream.ComputeEnumSize((int) ElementSymbolType);
      }
      if (Symbol.Length != 0) {
        size += 1 + pb::CodedOutputStream.ComputeStringSize(Symbol);
      }
      if (Exchange != global::Quanolor.ApiNext.Dist.GRPCProto.ExchangeEnum.UnknownExchange) {
        size += 1 + pb::CodedOutputStream.ComputeEnumSize((int) Exchange);
      }
      if (ElementId != global::Quanolor.ApiNext.Dist.GRPCProto.ElementIdEnum.UnknownElement) {
        size += 1 + pb::CodedOutputStream.ComputeEnumSize((int) ElementId);
      }
      if (Value.Length != 0) {
        size += 1 + pb::CodedOutputStream.ComputeStringSize(Value);
      }
      if (StartTick != 0L) {
        size += 1 + pb::CodedOutputStream.ComputeInt64Size(StartTick);
      }
      return size;
    }

    [global::System.Diagnostics.DebuggerNonUserCodeAttribute]
    public void MergeFrom(QuotesElementData other) {
      if (other == null) {
        return;
      }
      // Like the other merges, only non-default values overwrite this instance, so merging a
      // record whose StartTick is 0 keeps the existing tick.
      if (other.ElementSymbolType != global::Quanolor.ApiNext.Dist.GRPCProto.ElementSymbolTypeEnum.UnknownSymbolType) {
        ElementSymbolType = other.ElementSymbolType;
      }
      if (other.Symbol.Length != 0) {
        Symbol = other.Symbol;
      }
      if (other.Exchange != global::Quanolor.ApiNext.Dist.GRPCProto.ExchangeEnum.UnknownExchange) {
        Exchange = other.Exchange;
      }
      if (other.ElementId != global::Quanolor.ApiNext.Dist.GRPCProto.ElementIdEnum.UnknownElement) {
        ElementId = other.ElementId;
      }
      if (other.Value.Length != 0) {
        Value = other.Value;
      }
      if (other.StartTick != 0L) {
        StartTick = other.StartTick;
      }
    }

    /// <summary>
    /// Strings and StartTick go through their setters while the enums are stored directly; for
    /// values read off the wire the result is the same either way.
    /// </summary>
    [global::System.Diagnostics.DebuggerNonUserCodeAttribute]
    public void MergeFrom(pb::CodedInputStream input) {
      uint tag;
      while ((tag = input.ReadTag()) != 0) {
        switch(tag) {
          default:
            input.SkipLastField();
            break;
          case 8: {
            elementSymbolType_ = (global::Quanolor.ApiNext.Dist.GRPCProto.ElementSymbolTypeEnum) input.ReadEnum();
            break;
          }
          case 18: {
            Symbol = input.ReadString();
            break;
          }
          case 24: {
            exchange_ = (global::Quanolor.ApiNext.Dist.GRPCProto.ExchangeEnum) input.ReadEnum();
            break;
          }
          case 32: {
            elementId_ = (global::Quanolor.ApiNext.Dist.GRPCProto.ElementIdEnum) input.ReadEnum();
            break;
          }
          case 42: {
            Value = input.ReadString();
            break;
          }
          case 48: {
            // Reads a plain varint int64, matching the WriteInt64 call in WriteTo.
            StartTick = input.ReadInt64();
            break;
          }
        }
      }
    }
  }

  /// <summary>
  /// サーバからの返答内容
  /// </summary>
  public sealed class QuotesResponse : pb::IMessage<QuotesResponse> {
    private static readonly pb::MessageParser<QuotesResponse> _parser = new pb::MessageParser<QuotesResponse>(() => new QuotesResponse());
    [global::System.Diagnostics.DebuggerNonUserCodeAttribute]
    public static pb::MessageParser<QuotesResponse> Parser { get { return _parser; } }

    [global::System.Diagnostics.DebuggerNonUserCodeAttribute]
    public static pbr::MessageDescriptor Descriptor {
      // Index 3 in the shared descriptor's message list.
      get { return global::Quanolor.ApiNext.Dist.GRPCProto.QuanolorApiNextDistGRPCProtoReflection.Descriptor.MessageTypes[3]; }
    }

    [global::System.Diagnostics.DebuggerNonUserCodeAttribute]
    pbr::MessageDescriptor pb::IMessage.Descriptor {
      get { return Descriptor; }
    }

    [global::System.Diagnostics.DebuggerNonUserCodeAttribute]
    public QuotesResponse() {
    }
    [global::System.Diagnostics.DebuggerNonUserCodeAttribute]
    public QuotesResponse(QuotesResponse other) : this() {
      responseType_ = other.responseType_;
      disconnectReason_ = other.disconnectReason_;
      numberOfQuotes_ = other.numberOfQuotes_;
      // The element list is cloned along with each QuotesElementData it holds, so the copy's
      // records can change without touching this response.
      elementDataList_ = other.elementDataList_.Clone();
    }

    [global::System.Diagnostics.DebuggerNonUserCodeAttribute]
    public QuotesResponse Clone() {
      return new QuotesResponse(this);
    }

    /// <summary>Field number for the "responseType" field.</summary>
    public const int ResponseTypeFieldNumber = 1;
    private global::Quanolor.ApiNext.Dist.GRPCProto.ResponseTypeEnum responseType_ = global::Quanolor.ApiNext.Dist.GRPCProto.ResponseTypeEnum.UnknownType;
    [global::System.Diagnostics.DebuggerNonUserCodeAttribute]
    public global::Quanolor.ApiNext.Dist.GRPCProto.ResponseTypeEnum ResponseType {
      get { return responseType_; }
      set {
        responseType_ = value;
      }
    }

    /// <summary>Field number for the "disconnectReason" field.</summary>
    public const int DisconnectReasonFieldNumber = 2;
    private global::Quanolor.ApiNext.Dist.GRPCProto.DisconnectReasonEnum disconnectReason_ = global::Quanolor.ApiNext.Dist.GRPCProto.DisconnectReasonEnum.UnknownReason;
    [global::System.Diagnostics.DebuggerNonUserCodeAttribute]
    public global::Quanolor.ApiNext.Dist.GRPCProto.DisconnectReasonEnum DisconnectReason {
      get { return disconnectReason_; }
      set {
        disconnectReason_ = value;
      }
    }

    /// <summary>Field number for the "numberOfQuotes" field.</summary>
    public const int NumberOfQuotesFieldNumber = 3;
    /// <summary>
    /// NumberOfQuotes is a separate int32 field; nothing in this class keeps it equal to
    /// ElementDataList.Count, and 0 is treated as unset.
    /// </summary>
    private int numberOfQuotes_;
    [global::System.Diagnostics.DebuggerNonUserCodeAttribute]
    public int NumberOfQuotes {
      get { return numberOfQuotes_; }
      set {
        numberOfQuotes_ = value;
      }
    }

    /// <summary>Field number for the "elementDataList" field.</summary>
    public const int ElementDataListFieldNumber = 4;
    /// <summary>
    /// Tag 34 is (4 &lt;&lt; 3) | 2; each record is a separate nested message with its own tag and
    /// length. Tag numbers only apply within one message, so the same 34 also serves QuotesTicket's
    /// packed id list.
    /// </summary>
    private static readonly pb::FieldCodec<global::Quanolor.ApiNext.Dist.GRPCProto.QuotesElementData> _repeated_elementDataList_codec
        = pb::FieldCodec.ForMessage(34, global::Quanolor.ApiNext.Dist.GRPCProto.QuotesElementData.Parser);
    private readonly pbc::RepeatedField<global::Quanolor.ApiNext.Dist.GRPCProto.QuotesElementData> elementDataList_ = new pbc::RepeatedField<global::Quanolor.ApiNext.Dist.GRPCProto.QuotesElementData>();
    [global::System.Diagnostics.DebuggerNonUserCodeAttribute]
    public pbc::RepeatedField<global::Quanolor.ApiNext.Dist.GRPCProto.QuotesElementData> ElementDataList {
      get { return elementDataList_; }
    }

    [global::System.Diagnostics.DebuggerNonUserCodeAttribute]
    public override bool Equals(object other) {
      return Equals(other as QuotesResponse);
    }

    [global::System.Diagnostics.DebuggerNonUserCodeAttribute]
    public bool Equals(QuotesResponse other) {
      if (ReferenceEquals(other, null)) {
        return false;
      }
      if (ReferenceEquals(other, this)) {
        return true;
      }
      if (ResponseType != other.ResponseType) return false;
      if (DisconnectReason != other.DisconnectReason) return false;
      if (NumberOfQuotes != other.NumberOfQuotes) return false;
      // Compares the records one by one in order, using QuotesElementData.Equals.
      if(!elementDataList_.Equals(other.elementDataList_)) return false;
      return true;
    }

    [global::System.Diagnostics.DebuggerNonUserCodeAttribute]
    public override int GetHashCode() {
      int hash = 1;
      if (ResponseType != global::Quanolor.ApiNext.Dist.GRPCProto.ResponseTypeEnum.UnknownType) hash ^= ResponseType.GetHashCode();
      if (DisconnectReason != global::Quanolor.ApiNext.Dist.GRPCProto.DisconnectReasonEnum.UnknownReason) hash ^= DisconnectReason.GetHashCode();
      if (NumberOfQuotes != 0) hash ^= NumberOfQuotes.GetHashCode();
      hash ^= elementDataList_.GetHashCode();
      return hash;
    }

    [global::System.Diagnostics.DebuggerNonUserCodeAttribute]
    public override string ToString() {
      return pb::JsonFormatter.ToDiagnosticString(this);
    }

    [global::System.Diagnostics.DebuggerNonUserCodeAttribute]
    public void WriteTo(pb::CodedOutputStream output) {
      // Tags 8, 16 and 24 are fields 1 to 3 with the varint wire type, written only when they
      // differ from their defaults.
      if (ResponseType != global::Quanolor.ApiNext.Dist.GRPCProto.ResponseTypeEnum.UnknownType) {
        output.WriteRawTag(8);
        output.WriteEnum((int) ResponseType);
      }
      if (DisconnectReason != global::Quanolor.ApiNext.Dist.GRPCProto.DisconnectReasonEnum.UnknownReason) {
        output.WriteRawTag(16);
        output.WriteEnum((int) DisconnectReason);
      }
      if (NumberOfQuotes != 0) {
        output.WriteRawTag(24);
        // A negative count is written as a sign-extended 10-byte varint.
        output.WriteInt32(NumberOfQuotes);
      }
      elementDataList_.WriteTo(output, _repeated_elementDataList_codec);
    }

    [global::System.Diagnostics.DebuggerNonUserCodeAttribute]
    public int CalculateSize() {
      int size = 0;
      if (ResponseType != global::Quanolor.ApiNext.Dist.GRPCProto.ResponseTypeEnum.UnknownType) {
        size += 1 + pb::CodedOutputStream.ComputeEnumSize((int) ResponseType);
      }
      if (DisconnectReason != global::Quanolor.ApiNext.Dist.GRPCProto.DisconnectReasonEnum.UnknownReason) {
        size += 1 + pb::CodedOutputStream.ComputeEnumSize((int) DisconnectReason);
      }
      if (NumberOfQuotes != 0) {
        size += 1 + pb::CodedOutputStream.ComputeInt32Size(NumberOfQuotes);
      }
      // Each record adds 1 tag byte, its varint length and its own CalculateSize result.
      size += elementDataList_.CalculateSize(_repeated_elementDataList_codec);
      return size;
    }

    [global::System.Diagnostics.DebuggerNonUserCodeAttribute]
    public void MergeFrom(QuotesResponse other) {
      if (other == null) {
        return;
      }
      if (other.ResponseType != global::Quanolor.ApiNext.Dist.GRPCProto.ResponseTypeEnum.UnknownType) {
        ResponseType = other.ResponseType;
      }
      if (other.DisconnectReason != global::Quanolor.ApiNext.Dist.GRPCProto.DisconnectReasonEnum.UnknownReason) {
        DisconnectReason = other.DisconnectReason;
      }
      if (other.NumberOfQuotes != 0) {
        NumberOfQuotes = other.NumberOfQuotes;
      }
      // Records from the other response are appended after the existing ones, and NumberOfQuotes
      // is not recomputed from them.
      elementDataList_.Add(other.elementDataList_);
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
            responseType_ = (global::Quanolor.ApiNext.Dist.GRPCProto.ResponseTypeEnum) input.ReadEnum();
            break;
          }
          case 16: {
            disconnectReason_ = (global::Quanolor.ApiNext.Dist.GRPCProto.DisconnectReasonEnum) input.ReadEnum();
            break;
          }
          case 24: {
            // Goes through the property; an int32 varint read here may be any value, negative ones
            // included.
            NumberOfQuotes = input.ReadInt32();
            break;
          }
          case 34: {
            // Each tag-34 entry is parsed with QuotesElementData.Parser and appended, so records
            // keep their wire order.
            elementDataList_.AddEntriesFrom(input, _repeated_elementDataList_codec);
            break;
          }
        }
      }
    }
  }

  #endregion

}

#endregion Designer generated code
