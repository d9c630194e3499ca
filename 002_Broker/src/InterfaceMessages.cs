/*
 * Defines five protobuf messages for the Broker namespace: three commands that carry a
 * command-type string (one also carries a URI, a MIME type and an integer index), a request
 * holding a username, a flag and a token, and a reply holding a list of Trigger messages. Each
 * class serialises through the Google.Protobuf buffer path: WriteTo and
 * MergeFrom(CodedInputStream) hand off to the library, which calls back into InternalWriteTo and
 * InternalMergeFrom to emit or read tags field by field. Fields left at their default (empty
 * string, zero, false) are not written, so after a round trip they cannot be told apart from
 * absent fields. Tags a class does not recognise are kept in an UnknownFieldSet, which is written
 * back out, compared in Equals and folded into hash codes.
 */
using Grpc.Core;
using System;
using System.Linq;
using Microsoft.AspNetCore.Http;
using Microsoft.AspNetCore.Routing;

namespace Broker {
    /// <summary>
    /// A message with a single string field, CommandType, numbered 1. Sizing, writing, merging and
    /// hashing all treat an empty CommandType as not set.
    /// </summary>
    public sealed class StopAudioCommand : global::Google.Protobuf.IMessage<StopAudioCommand>, global::Google.Protobuf.IBufferMessage {
        /// <summary>
        /// A shared parser whose factory creates a fresh empty instance for every parse, so parsed
        /// messages never share state with one another.
        /// </summary>
        private static readonly global::Google.Protobuf.MessageParser<StopAudioCommand> _parser = new global::Google.Protobuf.MessageParser<StopAudioCommand>(() => new StopAudioCommand());
        /// <summary>
        /// Stays null until a tag this class does not recognise is read or merged in. Every method
        /// that reads it checks for null first, and its contents are written after the known
        /// fields.
        /// </summary>
        private global::Google.Protobuf.UnknownFieldSet _unknownFields;

        /// <summary>
        /// The field number is the high part of the wire tag. Tag 10 below is (1 &lt;&lt; 3) | 2,
        /// where 2 marks a length-delimited string.
        /// </summary>
        public const int CommandTypeFieldNumber = 1;

        [global::System.Diagnostics.DebuggerNonUserCodeAttribute]
        public static global::Google.Protobuf.MessageParser<StopAudioCommand> Parser { get { return _parser; } }

        [global::System.Diagnostics.DebuggerNonUserCodeAttribute]
        public static global::Google.Protobuf.Reflection.MessageDescriptor Descriptor {
            // Returns the entry at position 18 of the shared descriptor's message list. That
            // position must match this message's place in the list, or descriptor-driven output
            // such as ToString would describe a different message.
            get { return global::Broker.InterfaceReflection.Descriptor.MessageTypes[18]; }
        }

        [global::System.Diagnostics.DebuggerNonUserCodeAttribute]
        global::Google.Protobuf.Reflection.MessageDescriptor global::Google.Protobuf.IMessage.Descriptor {
            get { return Descriptor; }
        }

        /// <summary>
        /// Starts as an empty string rather than null, so the length checks in hashing, sizing and
        /// writing need no null guards. The setter keeps it non-null afterwards.
        /// </summary>
        private string commandType_ = "";

        [global::System.Diagnostics.DebuggerNonUserCodeAttribute]
        public StopAudioCommand() {
        }

        [global::System.Diagnostics.DebuggerNonUserCodeAttribute]
        public StopAudioCommand(StopAudioCommand other) : this() {
            // Strings are immutable, so copying the reference is enough. The unknown field set is
            // cloned so that the copy gets its own set.
            commandType_ = other.commandType_;
            _unknownFields = global::Google.Protobuf.UnknownFieldSet.Clone(other._unknownFields);
        }

        [global::System.Diagnostics.DebuggerNonUserCodeAttribute]
        public StopAudioCommand Clone() {
            // Clone goes through the copy constructor, so any new field must also be copied there
            // for clones to be complete.
            return new StopAudioCommand(this);
        }

        [global::System.Diagnostics.DebuggerNonUserCodeAttribute]
        public string CommandType {
            get { return commandType_; }
            set {
                // CheckNotNull throws ArgumentNullException for null, which keeps the empty string
                // as the only unset value. An empty string is accepted and means the field is not
                // written.
                commandType_ = global::Google.Protobuf.ProtoPreconditions.CheckNotNull(value, "value");
            }
        }

        [global::System.Diagnostics.DebuggerNonUserCodeAttribute]
        public override bool Equals(object other) {
            // A null argument, or one that is not a StopAudioCommand, becomes null through the
            // as-cast, and the typed overload then returns false.
            return Equals(other as StopAudioCommand);
        }

        [global::System.Diagnostics.DebuggerNonUserCodeAttribute]
        public bool Equals(StopAudioCommand other) {
            if (ReferenceEquals(other, null)) {
                return false;
            }
            if (ReferenceEquals(other, this)) {
                return true;
            }
            if (CommandType != other.CommandType) return false;
            // Unknown fields take part in equality. Two messages with the same CommandType are
            // unequal if one was parsed from bytes that carried an extra unrecognised tag.
            return Equals(_unknownFields, other._unknownFields);
        }

        [global::System.Diagnostics.DebuggerNonUserCodeAttribute]
        public override int GetHashCode() {
            // Starts at 1 and XORs in only fields that differ from their default. An empty message
            // therefore hashes to 1, and a CommandType explicitly set to empty hashes the same as
            // one never set, which agrees with Equals.
            int hash = 1;
            if (CommandType.Length != 0) hash ^= CommandType.GetHashCode();
            if (_unknownFields != null) {
                hash ^= _unknownFields.GetHashCode();
            }
            return hash;
        }

        [global::System.Diagnostics.DebuggerNonUserCodeAttribute]
        public override string ToString() {
            // Builds JSON text through the descriptor returned above, so a wrong descriptor
            // position would label the fields wrongly here.
            return global::Google.Protobuf.JsonFormatter.ToDiagnosticString(this);
        }

        [global::System.Diagnostics.DebuggerNonUserCodeAttribute]
        public void WriteTo(global::Google.Protobuf.CodedOutputStream output) {
            // Passes the message to the library's buffer writer, which calls back into
            // InternalWriteTo below. That method alone decides which bytes are emitted.
            output.WriteRawMessage(this);
        }

        [global::System.Diagnostics.DebuggerNonUserCodeAttribute]
        void global::Google.Protobuf.IBufferMessage.InternalWriteTo(ref global::Google.Protobuf.WriteContext output) {
            // The field is written only when non-empty. For example, CommandType "stop" emits the
            // tag byte 10, a length byte of 4, and then the four UTF-8 bytes.
            if (CommandType.Length != 0) {
                output.WriteRawTag(10);
                output.WriteString(CommandType);
            }
            // Unrecognised fields read earlier are written after the known ones, so a message
            // passed through unchanged keeps data this class cannot interpret.
            if (_unknownFields != null) {
                _unknownFields.WriteTo(ref output);
            }
        }

        [global::System.Diagnostics.DebuggerNonUserCodeAttribute]
        public int CalculateSize() {
            // Must mirror InternalWriteTo exactly. If it does not, the length prefix written for
            // this message when it is nested in another would disagree with the bytes actually
            // emitted.
            int size = 0;
            if (CommandType.Length != 0) {
                // One tag byte plus the length prefix and the UTF-8 bytes: for "stop" that is 1 +
                // 1 + 4 = 6.
                size += 1 + global::Google.Protobuf.CodedOutputStream.ComputeStringSize(CommandType);
            }
            if (_unknownFields != null) {
                size += _unknownFields.CalculateSize();
            }
            return size;
        }

        [global::System.Diagnostics.DebuggerNonUserCodeAttribute]
        public void MergeFrom(StopAudioCommand other) {
            // A null source is ignored rather than rejected.
            if (other == null) {
                return;
            }
            // Only a non-empty source value overwrites the current one, so merging can never reset
            // CommandType to empty. To clear it, assign the property directly.
            if (other.CommandType.Length != 0) {
                CommandType = other.CommandType;
            }
            // Unknown fields from both messages are combined rather than replaced.
            _unknownFields = global::Google.Protobuf.UnknownFieldSet.MergeFrom(_unknownFields, other._unknownFields);
        }

        [global::System.Diagnostics.DebuggerNonUserCodeAttribute]
        public void MergeFrom(global::Google.Protobuf.CodedInputStream input) {
            // Entry point for parsing from a stream. The library routes it to InternalMergeFrom,
            // which adds to whatever the instance already holds instead of starting fresh.
            input.ReadRawMessage(this);
        }

        [global::System.Diagnostics.DebuggerNonUserCodeAttribute]
        void global::Google.Protobuf.IBufferMessage.InternalMergeFrom(ref global::Google.Protobuf.ParseContext input) {
            uint tag;
            // ReadTag returns 0 at the end of the input or of the current length limit, which ends
            // the loop. If a field appears several times, its last value is the one kept.
            while ((tag = input.ReadTag()) != 0) {
                switch (tag) {
                    // Any tag not matched below is stored as an unknown field rather than failing
                    // the parse. This includes field 1 sent with the wrong wire type, such as tag
                    // 8 (field 1 as a varint).
                    default:
                        _unknownFields = global::Google.Protobuf.UnknownFieldSet.MergeFieldFrom(_unknownFields, ref input);
                        break;
                    case 10: {
                        CommandType = input.ReadString();
                        break;
                    }
                }
            }
        }

    }
    /// <summary>
    /// A command message with four fields numbered 1 to 4: three strings (command type, URI, MIME
    /// type) and a signed 32-bit index. Each method follows the same pattern as StopAudioCommand,
    /// applied to all four fields in field-number order.
    /// </summary>
    public sealed class StoredAudioCommand : global::Google.Protobuf.IMessage<StoredAudioCommand>, global::Google.Protobuf.IBufferMessage {
        private static readonly global::Google.Protobuf.MessageParser<StoredAudioCommand> _parser = new global::Google.Protobuf.MessageParser<StoredAudioCommand>(() => new StoredAudioCommand());
        private global::Google.Protobuf.UnknownFieldSet _unknownFields;

        public const int CommandTypeFieldNumber = 1;
        public const int UriFieldNumber = 2;
        public const int MimeTypeFieldNumber = 3;
        /// <summary>
        /// Index uses varint encoding, so its tag is (4 &lt;&lt; 3) | 0 = 32. The three string
        /// fields use tags 10, 18 and 26.
        /// </summary>
        public const int IndexFieldNumber = 4;

        [global::System.Diagnostics.DebuggerNonUserCodeAttribute]
        public static global::Google.Protobuf.MessageParser<StoredAudioCommand> Parser { get { return _parser; } }

        [global::System.Diagnostics.DebuggerNonUserCodeAttribute]
        public static global::Google.Protobuf.Reflection.MessageDescriptor Descriptor {
            // Position 19 in the shared descriptor's message list; it must stay aligned with that
            // list.
            get { return global::Broker.InterfaceReflection.Descriptor.MessageTypes[19]; }
        }

        [global::System.Diagnostics.DebuggerNonUserCodeAttribute]
        global::Google.Protobuf.Reflection.MessageDescriptor global::Google.Protobuf.IMessage.Descriptor {
            get { return Descriptor; }
        }

        private string commandType_ = "";
        private string uri_ = "";
        private string mimeType_ = "";
        /// <summary>
        /// Zero is the default, and every method below treats it as not set: it is not written, not
        /// hashed and not merged over another value.
        /// </summary>
        private int index_;

        [global::System.Diagnostics.DebuggerNonUserCodeAttribute]
        public StoredAudioCommand() {
        }

        [global::System.Diagnostics.DebuggerNonUserCodeAttribute]
        public StoredAudioCommand(StoredAudioCommand other) : this() {
            commandType_ = other.commandType_;
            uri_ = other.uri_;
            mimeType_ = other.mimeType_;
            index_ = other.index_;
            // All four fields and the unknown set must be copied here, or Clone would drop data.
            _unknownFields = global::Google.Protobuf.UnknownFieldSet.Clone(other._unknownFields);
        }

        [global::System.Diagnostics.DebuggerNonUserCodeAttribute]
        public StoredAudioCommand Clone() {
            return new StoredAudioCommand(this);
        }

        [global::System.Diagnostics.DebuggerNonUserCodeAttribute]
        public string CommandType {
            get { return commandType_; }
            set {
                commandType_ = global::Google.Protobuf.ProtoPreconditions.CheckNotNull(value, "value");
            }
        }

        [global::System.Diagnostics.DebuggerNonUserCodeAttribute]
        public string Uri {
            get { return uri_; }
            set {
                uri_ = global::Google.Protobuf.ProtoPreconditions.CheckNotNull(value, "value");
            }
        }

        [global::System.Diagnostics.DebuggerNonUserCodeAttribute]
        public string MimeType {
            get { return mimeType_; }
            set {
                mimeType_ = global::Google.Protobuf.ProtoPreconditions.CheckNotNull(value, "value");
            }
        }

        [global::System.Diagnostics.DebuggerNonUserCodeAttribute]
        public int Index {
            get { return index_; }
            set {
                // There is no range check. Negative values are accepted, but each one costs ten
                // bytes on the wire, as CalculateSize shows.
                index_ = value;
            }
        }

        [global::System.Diagnostics.DebuggerNonUserCodeAttribute]
        public override bool Equals(object other) {
            return Equals(other as StoredAudioCommand);
        }

        [global::System.Diagnostics.DebuggerNonUserCodeAttribute]
        public bool Equals(StoredAudioCommand other) {
            if (ReferenceEquals(other, null)) {
                return false;
            }
            if (ReferenceEquals(other, this)) {
                return true;
            }
            // Fields are compared in declaration order, and the first difference returns false.
            // String comparison is ordinal and case-sensitive.
            if (CommandType != other.CommandType) return false;
            if (Uri != other.Uri) return false;
            if (MimeType != other.MimeType) return false;
            if (Index != other.Index) return false;
            return Equals(_unknownFields, other._unknownFields);
        }

        [global::System.Diagnostics.DebuggerNonUserCodeAttribute]
        public override int GetHashCode() {
            int hash = 1;
            if (CommandType.Length != 0) hash ^= CommandType.GetHashCode();
            if (Uri.Length != 0) hash ^= Uri.GetHashCode();
            if (MimeType.Length != 0) hash ^= MimeType.GetHashCode();
            // Index contributes only when non-zero, which keeps zero and unset hashing alike, just
            // as they compare equal.
            if (Index != 0) hash ^= Index.GetHashCode();
            if (_unknownFields != null) {
                hash ^= _unknownFields.GetHashCode();
            }
            return hash;
        }

        [global::System.Diagnostics.DebuggerNonUserCodeAttribute]
        public override string ToString() {
            return global::Google.Protobuf.JsonFormatter.ToDiagnosticString(this);
        }

        [global::System.Diagnostics.DebuggerNonUserCodeAttribute]
        public void WriteTo(global::Google.Protobuf.CodedOutputStream output) {
            output.WriteRawMessage(this);
        }

        [global::System.Diagnostics.DebuggerNonUserCodeAttribute]
        void global::Google.Protobuf.IBufferMessage.InternalWriteTo(ref global::Google.Protobuf.WriteContext output) {
            if (CommandType.Length != 0) {
                output.WriteRawTag(10);
                output.WriteString(CommandType);
            }
            // Each field is written only when non-default, and always in field-number order. Equal
            // messages with matching unknown fields therefore serialise to identical bytes.
            if (Uri.Length != 0) {
                output.WriteRawTag(18);
                output.WriteString(Uri);
            }
            if (MimeType.Length != 0) {
                output.WriteRawTag(26);
                output.WriteString(MimeType);
            }
            // Index is written as a plain int32 varint, not zigzag. An Index of 5 becomes the
            // bytes 32, 5, while -1 is sign-extended to ten value bytes.
            if (Index != 0) {
                output.WriteRawTag(32);
                output.WriteInt32(Index);
            }
            if (_unknownFields != null) {
                _unknownFields.WriteTo(ref output);
            }
        }

        [global::System.Diagnostics.DebuggerNonUserCodeAttribute]
        public int CalculateSize() {
            int size = 0;
            if (CommandType.Length != 0) {
                size += 1 + global::Google.Protobuf.CodedOutputStream.ComputeStringSize(CommandType);
            }
            if (Uri.Length != 0) {
                size += 1 + global::Google.Protobuf.CodedOutputStream.ComputeStringSize(Uri);
            }
            if (MimeType.Length != 0) {
                size += 1 + global::Google.Protobuf.CodedOutputStream.ComputeStringSize(MimeType);
            }
            if (Index != 0) {
                // A tag byte plus the varint length of the value. An Index of 300 needs two bytes
                // (1 + 2 = 3), and any negative Index needs ten (1 + 10 = 11).
                size += 1 + global::Google.Protobuf.CodedOutputStream.ComputeInt32Size(Index);
            }
            if (_unknownFields != null) {
                size += _unknownFields.CalculateSize();
            }
            return size;
        }

        [global::System.Diagnostics.DebuggerNonUserCodeAttribute]
        public void MergeFrom(StoredAudioCommand other) {
            if (other == null) {
                return;
            }
            if (other.CommandType.Length != 0) {
                CommandType = other.CommandType;
            }
            if (other.Uri.Length != 0) {
                Uri = other.Uri;
            }
            if (other.MimeType.Length != 0) {
                MimeType = other.MimeType;
            }
            // A zero Index in the source leaves the current Index in place, so merging cannot
            // reset it to zero.
            if (other.Index != 0) {
                Index = other.Index;
            }
            _unknownFields = global::Google.Protobuf.UnknownFieldSet.MergeFrom(_unknownFields, other._unknownFields);
        }

        [global::System.Diagnostics.DebuggerNonUserCodeAttribute]
        public void MergeFrom(global::Google.Protobuf.CodedInputStream input) {
            input.ReadRawMessage(this);
        }

        [global::System.Diagnostics.DebuggerNonUserCodeAttribute]
        void global::Google.Protobuf.IBufferMessage.InternalMergeFrom(ref global::Google.Protobuf.ParseContext input) {
            uint tag;
            while ((tag = input.ReadTag()) != 0) {
                switch (tag) {
                    default:
                        _unknownFields = global::Google.Protobuf.UnknownFieldSet.MergeFieldFrom(_unknownFields, ref input);
                        break;
                    case 10: {
                        CommandType = input.ReadString();
                        break;
                    }
                    case 18: {
                        Uri = input.ReadString();
                        break;
                    }
                    case 26: {
                        MimeType = input.ReadString();
                        break;
                    }
                    // Tag 32 reads Index. If the tag appears twice in the input, the later value
                    // wins.
                    case 32: {
                        Index = input.ReadInt32();
                        break;
                    }
                }
            }
        }

    }
    /// <summary>
    /// Has the same single-field shape as StopAudioCommand but its own descriptor, at position 20.
    /// Bytes written by one parse cleanly as the other, so the message type must come from context
    /// rather than from the payload.
    /// </summary>
    public sealed class ClearDisplayCommand : global::Google.Protobuf.IMessage<ClearDisplayCommand>, global::Google.Protobuf.IBufferMessage {
        private static readonly global::Google.Protobuf.MessageParser<ClearDisplayCommand> _parser = new global::Google.Protobuf.MessageParser<ClearDisplayCommand>(() => new ClearDisplayCommand());
        private global::Google.Protobuf.UnknownFieldSet _unknownFields;

        public const int CommandTypeFieldNumber = 1;

        [global::System.Diagnostics.DebuggerNonUserCodeAttribute]
        public static global::Google.Protobuf.MessageParser<ClearDisplayCommand> Parser { get { return _parser; } }

        [global::System.Diagnostics.DebuggerNonUserCodeAttribute]
        public static global::Google.Protobuf.Reflection.MessageDescriptor Descriptor {
            // Position 20 in the shared descriptor's message list; it must stay aligned with that
            // list.
            get { return global::Broker.InterfaceReflection.Descriptor.MessageTypes[20]; }
        }

        [global::System.Diagnostics.DebuggerNonUserCodeAttribute]
        global::Google.Protobuf.Reflection.MessageDescriptor global::Google.Protobuf.IMessage.Descriptor {
            get { return Descriptor; }
        }

        private string commandType_ = "";

        [global::System.Diagnostics.DebuggerNonUserCodeAttribute]
        public ClearDisplayCommand() {
        }

        [global::System.Diagnostics.DebuggerNonUserCodeAttribute]
        public ClearDisplayCommand(ClearDisplayCommand other) : this() {
            commandType_ = other.commandType_;
            _unknownFields = global::Google.Protobuf.UnknownFieldSet.Clone(other._unknownFields);
        }

        [global::System.Diagnostics.DebuggerNonUserCodeAttribute]
        public ClearDisplayCommand Clone() {
            return new ClearDisplayCommand(this);
        }

        [global::System.Diagnostics.DebuggerNonUserCodeAttribute]
        public string CommandType {
            get { return commandType_; }
            set {
                commandType_ = global::Google.Protobuf.ProtoPreconditions.CheckNotNull(value, "value");
            }
        }

        [global::System.Diagnostics.DebuggerNonUserCodeAttribute]
        public override bool Equals(object other) {
            return Equals(other as ClearDisplayCommand);
        }

        [global::System.Diagnostics.DebuggerNonUserCodeAttribute]
        public bool Equals(ClearDisplayCommand other) {
            if (ReferenceEquals(other, null)) {
                return false;
            }
            if (ReferenceEquals(other, this)) {
                return true;
            }
            if (CommandType != other.CommandType) return false;
            return Equals(_unknownFields, other._unknownFields);
        }

        [global::System.Diagnostics.DebuggerNonUserCodeAttribute]
        public override int GetHashCode() {
            int hash = 1;
            // Hashes CommandType only when non-empty, so a default instance hashes to 1, as an
            // empty StopAudioCommand does.
            if (CommandType.Length != 0) hash ^= CommandType.GetHashCode();
            if (_unknownFields != null) {
                hash ^= _unknownFields.GetHashCode();
            }
            return hash;
        }

        [global::System.Diagnostics.DebuggerNonUserCodeAttribute]
        public override string ToString() {
            return global::Google.Protobuf.JsonFormatter.ToDiagnosticString(this);
        }

        [global::System.Diagnostics.DebuggerNonUserCodeAttribute]
        public void WriteTo(global::Google.Protobuf.CodedOutputStream output) {
            output.WriteRawMessage(this);
        }

        [global::System.Diagnostics.DebuggerNonUserCodeAttribute]
        void global::Google.Protobuf.IBufferMessage.InternalWriteTo(ref global::Google.Protobuf.WriteContext output) {
            if (CommandType.Length != 0) {
                output.WriteRawTag(10);
                output.WriteString(CommandType);
            }
            if (_unknownFields != null) {
                _unknownFields.WriteTo(ref output);
            }
        }

        [global::System.Diagnostics.DebuggerNonUserCodeAttribute]
        public int CalculateSize() {
            int size = 0;
            if (CommandType.Length != 0) {
                size += 1 + global::Google.Protobuf.CodedOutputStream.ComputeStringSize(CommandType);
            }
            if (_unknownFields != null) {
                size += _unknownFields.CalculateSize();
            }
            return size;
        }

        [global::System.Diagnostics.DebuggerNonUserCodeAttribute]
        public void MergeFrom(ClearDisplayCommand other) {
            if (other == null) {
                return;
            }
            if (other.CommandType.Length != 0) {
                CommandType = other.CommandType;
            }
            _unknownFields = global::Google.Protobuf.UnknownFieldSet.MergeFrom(_unknownFields, other._unknownFields);
        }

        [global::System.Diagnostics.DebuggerNonUserCodeAttribute]
        public void MergeFrom(global::Google.Protobuf.CodedInputStream input) {
            input.ReadRawMessage(this);
        }

        [global::System.Diagnostics.DebuggerNonUserCodeAttribute]
        void global::Google.Protobuf.IBufferMessage.InternalMergeFrom(ref global::Google.Protobuf.ParseContext input) {
            uint tag;
            while ((tag = input.ReadTag()) != 0) {
                switch (tag) {
                    default:
                        _unknownFields = global::Google.Protobuf.UnknownFieldSet.MergeFieldFrom(_unknownFields, ref input);
                        break;
                    case 10: {
                        CommandType = input.ReadString();
                        break;
                    }
                }
            }
        }

    }
    /// <summary>
    /// A request carrying a username string, a boolean flag named Full and a token string as fields
    /// 1 to 3. Its methods follow the same read, write, size and merge pattern as the command
    /// messages.
    /// </summary>
    public sealed class TriggerRequest : global::Google.Protobuf.IMessage<TriggerRequest>, global::Google.Protobuf.IBufferMessage {
        private static readonly global::Google.Protobuf.MessageParser<TriggerRequest> _parser = new global::Google.Protobuf.MessageParser<TriggerRequest>(() => new TriggerRequest());
        private global::Google.Protobuf.UnknownFieldSet _unknownFields;

        public const int UsernameFieldNumber = 1;
        public const int FullFieldNumber = 2;
        /// <summary>
        /// Wire tags used below: Username is 10, Full is (2 &lt;&lt; 3) | 0 = 16 as a varint, and
        /// Token is (3 &lt;&lt; 3) | 2 = 26.
        /// </summary>
        public const int TokenFieldNumber = 3;

        [global::System.Diagnostics.DebuggerNonUserCodeAttribute]
        public static global::Google.Protobuf.MessageParser<TriggerRequest> Parser { get { return _parser; } }

        [global::System.Diagnostics.DebuggerNonUserCodeAttribute]
        public static global::Google.Protobuf.Reflection.MessageDescriptor Descriptor {
            // Position 21 in the shared descriptor's message list.
            get { return global::Broker.InterfaceReflection.Descriptor.MessageTypes[21]; }
        }

        [global::System.Diagnostics.DebuggerNonUserCodeAttribute]
        global::Google.Protobuf.Reflection.MessageDescriptor global::Google.Protobuf.IMessage.Descriptor {
            get { return Descriptor; }
        }

        private string username_ = "";
        /// <summary>
        /// False is the default, and like an empty string it is treated as unset in every method
        /// below.
        /// </summary>
        private bool full_;
        private string token_ = "";

        [global::System.Diagnostics.DebuggerNonUserCodeAttribute]
        public TriggerRequest() {
        }

        [global::System.Diagnostics.DebuggerNonUserCodeAttribute]
        public TriggerRequest(TriggerRequest other) : this() {
            username_ = other.username_;
            full_ = other.full_;
            token_ = other.token_;
            _unknownFields = global::Google.Protobuf.UnknownFieldSet.Clone(other._unknownFields);
        }

        [global::System.Diagnostics.DebuggerNonUserCodeAttribute]
        public TriggerRequest Clone() {
            return new TriggerRequest(this);
        }

        [global::System.Diagnostics.DebuggerNonUserCodeAttribute]
        public string Username {
            get { return username_; }
            set {
                username_ = global::Google.Protobuf.ProtoPreconditions.CheckNotNull(value, "value");
            }
        }

        [global::System.Diagnostics.DebuggerNonUserCodeAttribute]
        public bool Full {
            get { return full_; }
            set {
                full_ = value;
            }
        }

        [global::System.Diagnostics.DebuggerNonUserCodeAttribute]
        public string Token {
            get { return token_; }
            set {
                // The same null check as the other string setters applies here. An empty token
                // means the field is left off the wire.
                token_ = global::Google.Protobuf.ProtoPreconditions.CheckNotNull(value, "value");
            }
        }

        [global::System.Diagnostics.DebuggerNonUserCodeAttribute]
        public override bool Equals(object other) {
            return Equals(other as TriggerRequest);
        }

        [global::System.Diagnostics.DebuggerNonUserCodeAttribute]
        public bool Equals(TriggerRequest other) {
            if (ReferenceEquals(other, null)) {
                return false;
            }
            if (ReferenceEquals(other, this)) {
                return true;
            }
            if (Username != other.Username) return false;
            if (Full != other.Full) return false;
            if (Token != other.Token) return false;
            return Equals(_unknownFields, other._unknownFields);
        }

        [global::System.Diagnostics.DebuggerNonUserCodeAttribute]
        public override int GetHashCode() {
            int hash = 1;
            if (Username.Length != 0) hash ^= Username.GetHashCode();
            // The flag is hashed only when true, so false and unset share a hash, just as they
            // compare equal.
            if (Full != false) hash ^= Full.GetHashCode();
            if (Token.Length != 0) hash ^= Token.GetHashCode();
            if (_unknownFields != null) {
                hash ^= _unknownFields.GetHashCode();
            }
            return hash;
        }

        [global::System.Diagnostics.DebuggerNonUserCodeAttribute]
        public override string ToString() {
            return global::Google.Protobuf.JsonFormatter.ToDiagnosticString(this);
        }

        [global::System.Diagnostics.DebuggerNonUserCodeAttribute]
        public void WriteTo(global::Google.Protobuf.CodedOutputStream output) {
            output.WriteRawMessage(this);
        }

        [global::System.Diagnostics.DebuggerNonUserCodeAttribute]
        void global::Google.Protobuf.IBufferMessage.InternalWriteTo(ref global::Google.Protobuf.WriteContext output) {
            if (Username.Length != 0) {
                output.WriteRawTag(10);
                output.WriteString(Username);
            }
            // A true flag is written as tag 16 followed by the single byte 1; false writes nothing
            // at all.
            if (Full != false) {
                output.WriteRawTag(16);
                output.WriteBool(Full);
            }
            if (Token.Length != 0) {
                output.WriteRawTag(26);
                output.WriteString(Token);
            }
            if (_unknownFields != null) {
                _unknownFields.WriteTo(ref output);
            }
        }

        [global::System.Diagnostics.DebuggerNonUserCodeAttribute]
        public int CalculateSize() {
            int size = 0;
            if (Username.Length != 0) {
                size += 1 + global::Google.Protobuf.CodedOutputStream.ComputeStringSize(Username);
            }
            if (Full != false) {
                // A bool always encodes as one byte, so a true flag adds exactly one tag byte plus
                // one value byte, with no call to the size helpers.
                size += 1 + 1;
            }
            if (Token.Length != 0) {
                size += 1 + global::Google.Protobuf.CodedOutputStream.ComputeStringSize(Token);
            }
            if (_unknownFields != null) {
                size += _unknownFields.CalculateSize();
            }
            return size;
        }

        [global::System.Diagnostics.DebuggerNonUserCodeAttribute]
        public void MergeFrom(TriggerRequest other) {
            if (other == null) {
                return;
            }
            if (other.Username.Length != 0) {
                Username = other.Username;
            }
            // Only true is copied, so merging a source whose Full is false never turns a true flag
            // off.
            if (other.Full != false) {
                Full = other.Full;
            }
            if (other.Token.Length != 0) {
                Token = other.Token;
            }
            _unknownFields = global::Google.Protobuf.UnknownFieldSet.MergeFrom(_unknownFields, other._unknownFields);
        }

        [global::System.Diagnostics.DebuggerNonUserCodeAttribute]
        public void MergeFrom(global::Google.Protobuf.CodedInputStream input) {
            input.ReadRawMessage(this);
        }

        [global::System.Diagnostics.DebuggerNonUserCodeAttribute]
        void global::Google.Protobuf.IBufferMessage.InternalMergeFrom(ref global::Google.Protobuf.ParseContext input) {
            uint tag;
            while ((tag = input.ReadTag()) != 0) {
                switch (tag) {
                    default:
                        _unknownFields = global::Google.Protobuf.UnknownFieldSet.MergeFieldFrom(_unknownFields, ref input);
                        break;
                    case 10: {
                        Username = input.ReadString();
                        break;
                    }
                    // ReadBool treats any non-zero varint as true.
                    case 16: {
                        Full = input.ReadBool();
                        break;
                    }
                    case 26: {
                        Token = input.ReadString();
                        break;
                    }
                }
            }
        }

    }
    /// <summary>
    /// A reply holding a single repeated field of Trigger messages, numbered 1. Its state is a
    /// list, so merging appends entries rather than overwriting them, and an empty list is the
    /// default.
    /// </summary>
    public sealed class TriggerReply : global::Google.Protobuf.IMessage<TriggerReply>, global::Google.Protobuf.IBufferMessage {
        private static readonly global::Google.Protobuf.MessageParser<TriggerReply> _parser = new global::Google.Protobuf.MessageParser<TriggerReply>(() => new TriggerReply());
        private global::Google.Protobuf.UnknownFieldSet _unknownFields;

        public const int TriggersFieldNumber = 1;

        [global::System.Diagnostics.DebuggerNonUserCodeAttribute]
        public static global::Google.Protobuf.MessageParser<TriggerReply> Parser { get { return _parser; } }

        [global::System.Diagnostics.DebuggerNonUserCodeAttribute]
        public static global::Google.Protobuf.Reflection.MessageDescriptor Descriptor {
            get { return global::Broker.InterfaceReflection.Descriptor.MessageTypes[22]; }
        }

        [global::System.Diagnostics.DebuggerNonUserCodeAttribute]
        global::Google.Protobuf.Reflection.MessageDescriptor global::Google.Protobuf.IMessage.Descriptor {
            get { return Descriptor; }
        }

        /// <summary>
        /// A codec shared by every instance for reading and writing list entries. It is fixed to
        /// tag 10, (1 &lt;&lt; 3) | 2, and parses each entry with Trigger.Parser, so every element
        /// is written as its own tag-length-bytes record.
        /// </summary>
        private static readonly global::Google.Protobuf.FieldCodec<global::Broker.Trigger> _repeated_triggers_codec
            = global::Google.Protobuf.FieldCodec.ForMessage(10, global::Broker.Trigger.Parser);
        /// <summary>
        /// The list is created once per instance and exposed only through a getter, so callers fill
        /// it with Add rather than replacing it. The copy constructor is the only other place that
        /// assigns it.
        /// </summary>
        private readonly global::Google.Protobuf.Collections.RepeatedField<global::Broker.Trigger> triggers_ = new global::Google.Protobuf.Collections.RepeatedField<global::Broker.Trigger>();

        [global::System.Diagnostics.DebuggerNonUserCodeAttribute]
        public TriggerReply() {
        }

        [global::System.Diagnostics.DebuggerNonUserCodeAttribute]
        public TriggerReply(TriggerReply other) : this() {
            // The copy gets its own list from Clone, so adding or removing entries on the copy
            // leaves the source list unchanged.
            triggers_ = other.triggers_.Clone();
            _unknownFields = global::Google.Protobuf.UnknownFieldSet.Clone(other._unknownFields);
        }

        [global::System.Diagnostics.DebuggerNonUserCodeAttribute]
        public TriggerReply Clone() {
            return new TriggerReply(this);
        }

        [global::System.Diagnostics.DebuggerNonUserCodeAttribute]
        public global::Google.Protobuf.Collections.RepeatedField<global::Broker.Trigger> Triggers {
            // There is no setter: the property returns the live list, and changes made through it
            // change this message.
            get { return triggers_; }
        }

        [global::System.Diagnostics.DebuggerNonUserCodeAttribute]
        public override bool Equals(object other) {
            return Equals(other as TriggerReply);
        }

        [global::System.Diagnostics.DebuggerNonUserCodeAttribute]
        public bool Equals(TriggerReply other) {
            if (ReferenceEquals(other, null)) {
                return false;
            }
            if (ReferenceEquals(other, this)) {
                return true;
            }
            // List equality is element by element and in order, so the same triggers in a
            // different order make two replies unequal.
            if(!triggers_.Equals(other.triggers_)) return false;
            return Equals(_unknownFields, other._unknownFields);
        }

        [global::System.Diagnostics.DebuggerNonUserCodeAttribute]
        public override int GetHashCode() {
            int hash = 1;
            // The list hash is always mixed in, even when the list is empty. The scalar fields of
            // the other messages, by contrast, are skipped at their default.
            hash ^= triggers_.GetHashCode();
            if (_unknownFields != null) {
                hash ^= _unknownFields.GetHashCode();
            }
            return hash;
        }

        [global::System.Diagnostics.DebuggerNonUserCodeAttribute]
        public override string ToString() {
            return global::Google.Protobuf.JsonFormatter.ToDiagnosticString(this);
        }

        [global::System.Diagnostics.DebuggerNonUserCodeAttribute]
        public void WriteTo(global::Google.Protobuf.CodedOutputStream output) {
            output.WriteRawMessage(this);
        }

        [global::System.Diagnostics.DebuggerNonUserCodeAttribute]
        void global::Google.Protobuf.IBufferMessage.InternalWriteTo(ref global::Google.Protobuf.WriteContext output) {
            // Writes one tag-10 record per element in list order; an empty list writes nothing.
            triggers_.WriteTo(ref output, _repeated_triggers_codec);
            if (_unknownFields != null) {
                _unknownFields.WriteTo(ref output);
            }
        }

        [global::System.Diagnostics.DebuggerNonUserCodeAttribute]
        public int CalculateSize() {
            int size = 0;
            // Sums the tag, length prefix and body size of each element through the same codec, so
            // the total stays in step with the write above.
            size += triggers_.CalculateSize(_repeated_triggers_codec);
            if (_unknownFields != null) {
                size += _unknownFields.CalculateSize();
            }
            return size;
        }

        [global::System.Diagnostics.DebuggerNonUserCodeAttribute]
        public void MergeFrom(TriggerReply other) {
            if (other == null) {
                return;
            }
            // Appends the source's triggers after the existing ones and keeps duplicates, so
            // merging the same reply twice doubles the list.
            triggers_.Add(other.triggers_);
            _unknownFields = global::Google.Protobuf.UnknownFieldSet.MergeFrom(_unknownFields, other._unknownFields);
        }

        [global::System.Diagnostics.DebuggerNonUserCodeAttribute]
        public void MergeFrom(global::Google.Protobuf.CodedInputStream input) {
            input.ReadRawMessage(this);
        }

        [global::System.Diagnostics.DebuggerNonUserCodeAttribute]
        void global::Google.Protobuf.IBufferMessage.InternalMergeFrom(ref global::Google.Protobuf.ParseContext input) {
            uint tag;
            while ((tag = input.ReadTag()) != 0) {
                switch (tag) {
                    default:
                        _unknownFields = global::Google.Protobuf.UnknownFieldSet.MergeFieldFrom(_unknownFields, ref input);
                        break;
                    case 10: {
                        // Each occurrence of tag 10 appends one parsed Trigger. Entries therefore
                        // arrive in wire order, and repeated records are never collapsed.
                        triggers_.AddEntriesFrom(ref input, _repeated_triggers_codec);
                        break;
                    }
                }
            }
        }

    }

}
