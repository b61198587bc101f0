/*
 * Turns prices and volumes into disguised numbers and back using reversible arithmetic. Prices are
 * scaled, multiplied and offset in EncryptPrice, and DecryptPrice undoes those steps in reverse;
 * both round to DECIMAL_PRECISION places. Volumes are multiplied, truncated to an integer, XORed
 * with VOLUME_XOR_KEY and digit-reversed by ShuffleDecimalDigits, and DecryptVolume undoes these
 * steps in the opposite order. UnshuffleDecimalDigits reapplies the same shuffle as its inverse.
 * All members are static and share only the constants.
 */
using System;

namespace kabucomRecv
{
    /// <summary>
    /// 株価・出来高の簡易暗号化
    /// 
    /// 株価と出来高をシンプルな演算で暗号化・復号化するクラスです。
    /// </summary>
    public class SimpleStockCrypto
    {
        // 株価用暗号化定数
        public const decimal PRICE_MULTIPLIER = 1.41421356m;  // 乗数（1.41421356）
        public const decimal PRICE_OFFSET = 987.65m;          // オフセット（987.65）
        public const decimal ZERO_MARKER = -999999.88888888m; // ゼロ値用のマーカー（0を表現）
        
        // 出来高用暗号化定数
        public const decimal VOLUME_MULTIPLIER = 3.14159265m; // 出来高乗数（3.14159265）
        public const long VOLUME_XOR_KEY = 0x12345678;        // 出来高用XORキー（305419896）
        
        // 共通定数
        public const decimal NULL_MARKER = -999999.99999999m; // NULL値用のマーカー
        /// <summary>
        /// Both price methods round their result to this many places, and EncryptVolume passes it
        /// to Math.Round as well.
        /// </summary>
        public const int DECIMAL_PRECISION = 8;                        // 小数点以下8桁

        /// <summary>
        /// 株価を暗号化します
        /// </summary>
        /// <param name="price">株価</param>
        /// <returns>暗号化された株価</returns>
        public static decimal? EncryptPrice(decimal? price)
        {
            // Null in gives null out, so a nullable price passes through unchanged. Example: 1.23
            // × 100000000 = 123000000, × 1.41421356 = 173948267.88, + 987.65 = 173949255.53.
            if (!price.HasValue)
                return null; // NULL値はnullのまま返す

            // 株価を1億倍して暗号化（乗算とオフセット）
            decimal result = price.Value * 100000000m * PRICE_MULTIPLIER + PRICE_OFFSET;
            
            // 小数点以下8桁の形式で返す
            return Math.Round(result, DECIMAL_PRECISION);
        }

        /// <summary>
        /// 暗号化された株価を復号化する
        /// </summary>
        /// <param name="encryptedPrice">暗号化された株価</param>
        /// <returns>復号化された株価</returns>
        public static decimal? DecryptPrice(decimal? encryptedPrice)
        {
            if (!encryptedPrice.HasValue) return null; // NULL値はnullのまま返す
                
            // 暗号化の逆操作
            decimal encrypted = encryptedPrice.Value - PRICE_OFFSET;         // オフセットを除去
            // Removes the offset before dividing, the reverse of the order used in EncryptPrice:
            // 173949255.53 − 987.65 = 173948267.88, ÷ 1.41421356 = 123000000, ÷ 100000000 = 1.23.
            // Dividing by the multiplier can leave a long fraction, which the rounding below trims
            // to 8 places.
            decimal result = encrypted / PRICE_MULTIPLIER / 100000000m;      // 乗数と1億で除算して元の値に戻す
            
            // 小数点以下8桁の形式で返す
            return Math.Round(result, DECIMAL_PRECISION);
        }

        /// <summary>
        /// 出来高を暗号化してdecimal型で返す
        /// </summary>
        /// <param name="volume">出来高</param>
        /// <returns>暗号化された出来高</returns>
        public static decimal EncryptVolume(long volume)
        {
            // 1. 出来高に乗数を適用
            decimal product = volume * VOLUME_MULTIPLIER;
            
            // 2. 整数部分を取得（乗算結果の整数部分）
            long intValue = (long)product;
            
            // 3. 整数部分にXOR演算（論理的変換）を適用
            long xoredValue = intValue ^ VOLUME_XOR_KEY;
            
            // 4. XOR演算結果をdecimal型に変換
            decimal result = xoredValue;
            
            // 5. decimal型変換後の数値の桁をシャッフル
            result = ShuffleDecimalDigits(result);
            
            // Trace for volume 100: 100 × 3.14159265 = 314.159265, truncated to 314. 314 XOR
            // 0x12345678 = 305420098, which has no trailing zeros, so the shuffle reverses it to
            // 890024503.
            return Math.Round(result, DECIMAL_PRECISION);
        }
        
        /// <summary>
        /// 暗号化された出来高をlong型で復号化する
        /// </summary>
        /// <param name="encryptedVolume">暗号化された出来高</param>
        /// <returns>復号化された出来高</returns>
        public static long DecryptVolume(decimal encryptedVolume)
        {
            // 1. シャッフル解除（暗号化の逆操作）
            decimal unshuffled = UnshuffleDecimalDigits(encryptedVolume);
            
            // 2. 整数部分を取得（実数から整数を得る）
            long intValue = (long)unshuffled;
            
            // 3. 整数部分にXOR演算を適用（暗号化の逆操作）
            long xoredValue = intValue ^ VOLUME_XOR_KEY;
            
            // 4. 元の出来高を計算（乗数で除算）
            decimal result = xoredValue / VOLUME_MULTIPLIER;
            
            // Math.Round without a mode rounds half to even. The truncation in EncryptVolume lost
            // less than 1 of the product, so after dividing the error is under about 0.32: 314 /
            // 3.14159265 ≈ 99.95, which rounds back to 100.
            return (long)Math.Round(result);
        }

        /// <summary>
        /// 数値の整数部と小数部の桁をそれぞれ逆順にする
        /// </summary>
        /// <param name="value">元の値</param>
        /// <returns>シャッフルされた値</returns>
        public static decimal ShuffleDecimalDigits(decimal value)
        {
            // 符号を退避して絶対値で処理する
            int sign = Math.Sign(value);
            // Math.Sign returns 0 for zero, so a zero input comes back as 0 after the final
            // multiply.
            value = Math.Abs(value);
            
            // 整数部分と小数部分を取得
            decimal integer = Math.Floor(value);
            decimal fraction = value - integer;
            
            // 整数部分と小数部分を別々にシャッフル
            long integerPart = (long)integer;
            // The fraction is scaled to an integer below 10^18, which fits in long, and Math.Floor
            // drops any digits past the 18th. The (long) cast of the integer part throws
            // OverflowException if it exceeds the long range.
            long fractionPart = (long)Math.Floor(fraction * 1000000000000000000m); // 小数点以下をすべて整数に変換
            
            // 整数部分をシャッフル
            long shuffledInteger = ShuffleLongDigits(integerPart);
            
            // 小数部分をシャッフル
            long shuffledFraction = ShuffleLongDigits(fractionPart);
            
            // シャッフルした値を結合して正しい小数の形に戻す
            decimal result = (decimal)shuffledInteger + ((decimal)shuffledFraction / 1000000000000000000m);

            // 再度符号を乗算
            result *= sign;

            // Example: for 12.25, the integer 12 becomes 21. The fraction 250000000000000000 keeps
            // its trailing zeros while 25 becomes 52, so the result is 21.52.
            return result;
        }

        /// <summary>
        /// シャッフルされた数値の桁を元に戻す
        /// </summary>
        /// <param name="value">シャッフルされた値</param>
        /// <returns>復元された値</returns>
        public static decimal UnshuffleDecimalDigits(decimal value)
        {
            // 逆シャッフル処理は、シャッフル関数をもう一度適用する
            return ShuffleDecimalDigits(value);
        }
        
        /// <summary>
        /// 整数の桁を逆順にする（末尾の0は逆順にせず末尾に残すので、もう一度かけると元に戻る）
        /// </summary>
        private static long ShuffleLongDigits(long value)
        {
            long reversed = 0;
            long trailingZeros = 1;
            // Trailing zeros are peeled off first and reattached unchanged. So 1200 reverses as 12
            // → 21 and returns 2100, and 2100 goes back to 1200. Without this, 1200 would reverse
            // to 21 and a second pass could not restore it. The value > 0 test keeps zero from
            // looping forever.
            while (value > 0 && value % 10 == 0)
            {
                trailingZeros *= 10;
                value /= 10;
            }

            // すべての桁を逆順に
            while (value > 0)
            {
                // Pops the lowest digit and appends it, so 123 builds 3, 32, 321. A zero or
                // negative input skips both loops and yields 0.
                long digit = value % 10;
                reversed = reversed * 10 + digit;
                value /= 10;
            }
            
            return reversed * trailingZeros;
        }
    }
}
