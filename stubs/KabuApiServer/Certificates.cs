// Stand-in for the broker's web API: the TLS pair of the gRPC server. A PEM certificate and key are
// read from the given paths, or made (self-signed, for localhost and 127.0.0.1) and written there.
using System.Net;
using System.Security.Cryptography;
using System.Security.Cryptography.X509Certificates;

namespace KabuApiServer;

public static class Certificates
{
    public static (string CertPem, string KeyPem) LoadOrCreate(string certPath, string keyPath)
    {
        if (File.Exists(certPath) && File.Exists(keyPath))
            return (File.ReadAllText(certPath), File.ReadAllText(keyPath));

        using var rsa = RSA.Create(2048);
        var request = new CertificateRequest("CN=localhost", rsa, HashAlgorithmName.SHA256, RSASignaturePadding.Pkcs1);
        var san = new SubjectAlternativeNameBuilder();
        san.AddDnsName("localhost");
        san.AddIpAddress(IPAddress.Loopback);
        request.CertificateExtensions.Add(san.Build());
        request.CertificateExtensions.Add(new X509BasicConstraintsExtension(true, false, 0, true));
        request.CertificateExtensions.Add(new X509KeyUsageExtension(
            X509KeyUsageFlags.DigitalSignature | X509KeyUsageFlags.KeyEncipherment | X509KeyUsageFlags.KeyCertSign, true));
        request.CertificateExtensions.Add(new X509EnhancedKeyUsageExtension(
            new OidCollection { new Oid("1.3.6.1.5.5.7.3.1") }, false));
        using var cert = request.CreateSelfSigned(DateTimeOffset.UtcNow.AddDays(-1), DateTimeOffset.UtcNow.AddYears(5));

        string certPem = cert.ExportCertificatePem();
        string keyPem = rsa.ExportRSAPrivateKeyPem();
        foreach (var path in new[] { certPath, keyPath })
        {
            var dir = Path.GetDirectoryName(Path.GetFullPath(path));
            Directory.CreateDirectory(dir);
        }
        File.WriteAllText(certPath, certPem);
        File.WriteAllText(keyPath, keyPem);
        return (certPem, keyPem);
    }
}
