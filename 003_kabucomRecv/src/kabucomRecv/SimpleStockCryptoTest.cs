/*
 * Runs a round-trip check of the price functions over a fixed list of values and writes each step
 * to crypto_test_results.log in the application base directory. RunAllTests owns the file writer,
 * brackets the run with timestamps, and then reports the log path or an error through Logger and
 * the console. RunPriceEncryptionTests takes that open writer and logs each case. A case passes
 * when DecryptPrice(EncryptPrice(x)) lies within 0.0001 of x.
 */
using System;
using System.IO;
using System.Collections.Generic;

namespace kabucomRecv
{
    public static class SimpleStockCryptoTest
    {
        public static void RunAllTests()
        {
            string testLogFilePath = Path.Combine(AppDomain.CurrentDomain.BaseDirectory, "crypto_test_results.log");

            try
            {
                // Passing false for append truncates any earlier log, so the file holds only the
                // latest run. The using block flushes and closes the file before the completion
                // message names the path.
                using (StreamWriter writer = new StreamWriter(testLogFilePath, false))
                {
                    writer.WriteLine($"===== SimpleStockCrypto テスト開始: {DateTime.Now} =====");
                    
                    RunPriceEncryptionTests(writer);
                    
                    writer.WriteLine($"===== テスト終了: {DateTime.Now} =====");
                }
                
                Logger.Info($"暗号化テストが完了しました。結果: {testLogFilePath}");
                Console.WriteLine($"暗号化テストが完了しました。結果: {testLogFilePath}");
            }
            catch (Exception ex)
            {
                // An exception from opening or writing the log ends the whole run. Only its
                // message goes to the console, while Logger also receives the exception object.
                Logger.Error($"テスト実行中にエラーが発生しました: {ex.Message}", ex);
                Console.WriteLine($"テスト実行中にエラーが発生しました: {ex.Message}");
            }
        }

        private static void RunPriceEncryptionTests(StreamWriter writer)
        {
            writer.WriteLine("\n----- 株価暗号化テスト -----");
            // Covers zero, a negative price, and small and large values. The three 1000000 entries
            // are equal as decimals but keep different scales, so they print with different
            // numbers of trailing zeros in the log.
            var testCases = new List<decimal>
            {
                0m, 1.23m, 9999.99m, -123.45m, 34349.01m, 34459m, 34271.63m, 1000000m,
                // 小数点以下の桁数が異なる同値
                1000000.00m, 1000000.0000m, 1000000.00000000m,
                0.0001m, 123456.78m
            };

            foreach (var testPrice in testCases)
            {
                // Each case has its own try, so an exception is logged for that case and the loop
                // moves on to the next one.
                try
                {
                    writer.WriteLine($"元の価格: {testPrice}");
                    
                    // 暗号化プロセスをステップごとに確認
                    
                    // ステップ1: 乗算
                    decimal step1 = testPrice * SimpleStockCrypto.PRICE_MULTIPLIER;
                    // The logged steps are computed here from PRICE_MULTIPLIER, PRICE_OFFSET and
                    // ShuffleDecimalDigits on their own. Only encrypted and decrypted below come
                    // from EncryptPrice and DecryptPrice, and only they feed the pass check.
                    writer.WriteLine($"暗号化ステップ1 (乗算後): {step1}");
                    
                    // ステップ2: オフセット追加
                    decimal step2 = step1 + SimpleStockCrypto.PRICE_OFFSET;
                    writer.WriteLine($"暗号化ステップ2 (オフセット追加後): {step2}");
                    
                    // ステップ3: シャッフル
                    decimal step3 = SimpleStockCrypto.ShuffleDecimalDigits(step2);
                    writer.WriteLine($"暗号化ステップ3 (シャッフル後): {step3}");
                    
                    // 最終暗号化結果
                    decimal? encrypted = SimpleStockCrypto.EncryptPrice(testPrice);
                    writer.WriteLine($"最終暗号化値: {encrypted}");
                    
                    if (!encrypted.HasValue)
                    {
                        writer.WriteLine("暗号化結果がnullのためテストを中断します");
                        writer.WriteLine("-----------------------");
                        continue;
                    }
                    
                    // 復号化プロセスをステップごとに確認
                    // ステップ1: アンシャッフル
                    decimal dStep1 = SimpleStockCrypto.UnshuffleDecimalDigits(encrypted.Value);
                    writer.WriteLine($"復号化ステップ1 (アンシャッフル後): {dStep1}");
                    
                    // ステップ2: オフセット除去
                    decimal dStep2 = dStep1 - SimpleStockCrypto.PRICE_OFFSET;
                    writer.WriteLine($"復号化ステップ2 (オフセット除去後): {dStep2}");
                    
                    // ステップ3: 除算
                    decimal dStep3 = dStep2 / SimpleStockCrypto.PRICE_MULTIPLIER;
                    writer.WriteLine($"復号化ステップ3 (除算後): {dStep3}");
                    
                    // 最終復号化結果
                    decimal? decrypted = SimpleStockCrypto.DecryptPrice(encrypted);
                    writer.WriteLine($"最終復号化値: {decrypted}");
                    
                    if (!decrypted.HasValue)
                    {
                        writer.WriteLine("復号化結果がnullのためテストを中断します");
                        writer.WriteLine("-----------------------");
                        continue;
                    }
                    
                    // The tolerance is absolute, not relative. Since DecryptPrice rounds to 8
                    // places, 1.23 decrypting to 1.23 gives a difference of 0 and passes.
                    bool isCorrect = Math.Abs(testPrice - decrypted.Value) < 0.0001m;
                    writer.WriteLine($"結果: {(isCorrect ? "成功" : "失敗")}");
                    
                    if (!isCorrect)
                    {
                        writer.WriteLine($"差異: {Math.Abs(testPrice - decrypted.Value)}");
                        // Runs only on failure. For a test price of 0 the division throws
                        // DivideByZeroException, which the catch below records as an exception for
                        // that case.
                        writer.WriteLine($"元の値との相対誤差: {(Math.Abs(testPrice - decrypted.Value) / testPrice) * 100}%");
                    }
                }
                catch (Exception ex)
                {
                    writer.WriteLine($"テスト失敗 - 例外発生: {ex.Message}");
                }
                // This separator closes every case that reaches the end of the loop body,
                // including cases caught above. The null branches write their own separator before
                // continue.
                writer.WriteLine("-----------------------");
            }
        }
    }
}
