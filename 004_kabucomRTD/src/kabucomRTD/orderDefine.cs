/*
 * Declares seven internal enums for order-related states and types, each member pinned to an
 * explicit integer. An integer therefore casts to the same name whatever the declaration order.
 * Casting an integer in a gap, such as 6 to orderState, gives a value with no name rather than an
 * error.
 */
namespace kabucomRTD
{
    enum orderState
    {
        待機 = 1,
        発注送信中 = 2,
        処理済 = 3,
        取消_訂正送信中 = 4,
        終了 = 5,
        削除済 = 10,
    };
    enum triggerState
    {
        有効 = 1,
        処理済 = 2,
        無効 = 3,
    }

    enum frontOrderState
    {
        予約中 = 1 ,
        注文依頼中 = 2,
        訂正依頼中 = 3,
        訂正後依頼中 = 4,
        変更依頼中 = 5,
        取消依頼中 = 6,
        一部約定 = 7,
        全約定 = 8,
        失効 = 9,
        取消済 = 10,
        エラー = 11
    }

    enum RecType
    {
        受付  = 1,
        繰越 = 2,
        期限切れ = 3,
        発注 = 4,
        訂正 = 5,
        取消 = 6,
        失効 = 7,
        約定 = 8,
    }

    /// <summary>
    /// Values are grouped by tens, from 10 up to 110, with variants numbered inside each group,
    /// e.g. 20 to 27.
    /// </summary>
    enum frontOrderType
    {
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
        約定_pmW指値 = 110
    }

    enum tradeDetailState
    {
        待機 = 1,
        送信中 = 2,
        処理済 = 3,
        エラー = 4,
        削除済 = 5
    }

    /// <summary>
    /// OrdType is the only one of these enums with a member at 0, so a default-initialised OrdType
    /// field is 無効.
    /// </summary>
    enum OrdType
    {
        無効 = 0,
        ザラバ = 1,
        寄り = 2,
        引け = 3,
        不成_指成 = 4,
        対当指値 = 5,
        IOC = 6
    }
}
