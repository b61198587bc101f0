using Xunit;

namespace kabucomRecv.Tests;

public class SimpleStockCryptoTests
{
    // 16 × 3.14159265 gives 50, and 50 XOR 0x12345678 is 305419850: its trailing 0 must survive the digit reversal.
    [Fact]
    public void VolumeWhoseXorEndsInZeroDecryptsBack()
    {
        Assert.Equal(16, SimpleStockCrypto.DecryptVolume(SimpleStockCrypto.EncryptVolume(16)));
    }
}
