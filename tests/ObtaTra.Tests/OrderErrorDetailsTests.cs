using ObtaTra;
using Xunit;

namespace ObtaTra.Tests
{
    public class OrderErrorDetailsTests
    {
        [Theory]
        [InlineData("100282", "FrontChannelID不正")]   // a documented code, through its constant
        [InlineData("-1", "異常終了コード")]
        [InlineData("2", "口座番号未存在エラー")]       // a code compared as a literal
        [InlineData("K00795", "可能額チェックエラー")]  // a code that is no number
        [InlineData("999999", "未知のコード-999999")]   // no code
        public void GetOrderErrorDetails_names_the_code(string code, string expected)
        {
            Assert.Equal(expected, new ClassKabucomN().GetOrderErrorDetails(code));
        }
    }
}
