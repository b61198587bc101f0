/*
 * Declares four internal enums of order, trade-detail, front-order-type and trigger states with
 * explicit integer values; none has a zero member, so a default-initialized variable holds an
 * unnamed value.
 */
#pragma warning disable 1591, 0612, 3021
#region Designer generated code

using pb = global::Google.Protobuf;
using pbc = global::Google.Protobuf.Collections;
using pbr = global::Google.Protobuf.Reflection;
using scg = global::System.Collections.Generic;
namespace ObtaTra {

  #region Enums
  internal enum orderState {
    待機 = 1,
    発注送信中 = 2,
    処理済 = 3,
    取消_訂正送信中 = 4,
    終了 = 5,
    /// <summary>
    /// 削除済 jumps to 10, leaving 6 through 9 unnamed.
    /// </summary>
    削除済 = 10,
  }

  internal enum tradeDetailState {
    待機 = 1,
    送信中 = 2,
    処理済 = 3,
    エラー = 4,
    削除済 = 5,
  }

  internal enum frontOrderType {
    /// <summary>
    /// Values cluster in tens with gaps, so 11, 12, 18 and 19 match no member.
    /// </summary>
    成行 = 10,
    寄成_前場 = 13,
    寄成_後場 = 14,
    引成_前場 = 15,
    引成_後場 = 16,
    IOC成行 = 17,
    指値 = 20,
    寄指_前場 = 21,
    寄指_後場 = 22,
    引指_前場 = 23,
    引指_後場 = 24,
    不成_前場 = 25,
    不成_後場 = 26,
    IOC指値 = 27,
    逆指値 = 30,
    W指値 = 40,
    W指不成_前場 = 41,
    W指不成_後場 = 42,
    始値_pm指値 = 50,
    終値_pm指値 = 51,
    トレーリング = 60,
    時間指定_成指 = 80,
    時間指定取消 = 81,
    時間指定訂正 = 82,
    時間指定W指値 = 83,
    約定_pm指値 = 90,
    約定_pm逆指値 = 100,
    約定_pmW指値 = 110,
  }

  internal enum triggerState {
    有効 = 1,
    処理済 = 2,
    無効 = 3,
  }

  #endregion

}

#endregion Designer generated code
