#pragma warning disable 1591, 0612, 3021
#region Designer generated code

using pb = global::Google.Protobuf;
using pbc = global::Google.Protobuf.Collections;
using pbr = global::Google.Protobuf.Reflection;
using scg = global::System.Collections.Generic;
namespace Quanolor.ApiNext.Dist.GRPCProto {

  /// <summary>
  /// Zero is UnknownReason, so it is the value a parsed message holds when the field is absent.
  /// Numbers not listed here still parse and are kept as raw integers.
  /// </summary>
  public enum DisconnectReasonEnum {
    /// <summary>
    /// UnknownReason
    /// </summary>
    [pbr::OriginalName("UNKNOWN_REASON")] UnknownReason = 0,
    /// <summary>
    /// IllegalRequest
    /// </summary>
    [pbr::OriginalName("ILLEGAL_REQUEST")] IllegalRequest = 1,
    /// <summary>
    /// OutOfService
    /// </summary>
    [pbr::OriginalName("OUT_OF_SERVICE")] OutOfService = 2,
    /// <summary>
    /// FatalError
    /// </summary>
    [pbr::OriginalName("FATAL_ERROR")] FatalError = 3,
    /// <summary>
    /// AuthorizationError
    /// </summary>
    [pbr::OriginalName("AUTHORIZATION_ERROR")] AuthorizationError = 4,
    /// <summary>
    /// PasswordChange
    /// </summary>
    [pbr::OriginalName("PASSWORD_CHANGE")] PasswordChange = 5,
    /// <summary>
    /// TokenAuthExpired
    /// </summary>
    [pbr::OriginalName("TOKEN_AUTH_EXPIRED")] TokenAuthExpired = 6,
  }

}

#endregion Designer generated code
