/*
 * Tests of separate SiMon_Common services. Each test builds its own objects, so no state is shared
 * between them. They cover decrypting cipher bytes, seeded random values, copying directories, the
 * activity log, restarting a UDP listener, disposing lazily resolved DI services, and mapping
 * changed types to DevOps save types.
 */
using System.Net;
using System.Net.Sockets;
using System.Text;
using CryptoLib;
using Microsoft.Extensions.DependencyInjection;
using SiMon_Common.Extensions;
using SiMon_Common.Models;
using SiMon_Common.Services;
using SiMon_Common.Utility;
using SiMon_Common.Web;
using Xunit;

public class CommonTests
{
    [Fact]
    public void CryptoServiceDecryptsAsciiBytesOfACipherAndGivesNullForBlankInput()
    {
        ICrypt crypt = new CryptWithSalt(SecureStrings.ConvertToSecureString("pass"), SecureStrings.ConvertToSecureString("saltsalt"));
        var service = new DefaultCryptoService(crypt);
        // The service's Decrypt takes bytes, so the cipher string from Encrypt is passed as its
        // ASCII bytes. Blank input is expected to give null.
        Assert.Equal("geheim", service.Decrypt(Encoding.ASCII.GetBytes(crypt.Encrypt("geheim"))));
        Assert.Null(service.Decrypt(Encoding.ASCII.GetBytes("  ")));
    }

    [Fact]
    public void RandomGeneratorRepeatsForOneSeedAndGivesValidSubnetMasks()
    {
        var a = new RandomGeneratorService(42);
        var b = new RandomGeneratorService(42);
        // Two generators with the same seed must give the same five addresses in the same order,
        // and their Sha1Generator values must match too.
        Assert.Equal(Enumerable.Range(0, 5).Select(_ => a.GetIPv4()), Enumerable.Range(0, 5).Select(_ => b.GetIPv4()));
        Assert.Equal(a.Sha1Generator.Next(), b.Sha1Generator.Next());
        for (var i = 0; i < 50; i++)
        {
            var bits = a.GetIPv4SubnetMask().Split('.').Aggregate(0u, (acc, x) => (acc << 8) | byte.Parse(x));
            Assert.Equal(0u, ~bits & (~bits + 1)); // ones only on the left: no 1 after a 0
            Assert.InRange(a.GetPort(), 0, 65535);
        }
    }

    [Fact]
    public void DirectoryCopyWithoutOverwriteOrSkipFailsWhenATargetFileExists()
    {
        var source = Directory.CreateTempSubdirectory("copysource").FullName;
        var target = Directory.CreateTempSubdirectory("copytarget").FullName;
        File.WriteAllText(Path.Combine(source, "a.txt"), "a");
        File.WriteAllText(Path.Combine(source, "b.txt"), "b");
        File.WriteAllText(Path.Combine(target, "a.txt"), "old");
        var service = new DefaultFileSystemService(new MemoryLogger());
        // Only a.txt exists in both directories. With Overwrite false, the copy is expected to
        // report false.
        Assert.False(service.CopyDirectory(new DirectoryCopyInstructions(source, target, Overwrite: false), dryRun: false));
    }

    [Fact]
    public void TracingActivityLogKeepsAddedEntries()
    {
        var log = new TracingActivityLogService();
        log.AddToActivityLog("started");
        Assert.Equal("started", Assert.Single(log.ActivityLogItems).StringValue);
    }

    [Fact]
    public async Task UdpListenerListensAgainAfterItsTokenWasCancelled()
    {
        int port;
        // Binding port 0 lets the OS choose a free port. The probe is disposed right away so the
        // listener can bind that port.
        using (var probe = new UdpClient(new IPEndPoint(IPAddress.Loopback, 0)))
            port = ((IPEndPoint)probe.Client.LocalEndPoint!).Port;
        var listener = new UdpListener(IPAddress.Loopback, port);
        using (var first = new CancellationTokenSource())
        {
            var run = listener.StartListening((_, _) => { }, first.Token);
            first.Cancel();
            // Cancelling the first token must end the run with an OperationCanceledException or a
            // subtype. The same listener object is then reused.
            await Assert.ThrowsAnyAsync<OperationCanceledException>(() => run);
        }

        var received = new TaskCompletionSource<string>();
        using var second = new CancellationTokenSource();
        // The second run on the same port must receive a datagram, which shows the listener works
        // again after being cancelled.
        _ = listener.StartListening((_, result) => received.TrySetResult(Encoding.ASCII.GetString(result.Buffer)), second.Token);
        using var sender = new UdpClient();
        await sender.SendAsync(Encoding.ASCII.GetBytes("hello"), new IPEndPoint(IPAddress.Loopback, port));
        // WaitAsync limits the wait to five seconds, so a listener that never receives fails the
        // test instead of hanging it.
        Assert.Equal("hello", await received.Task.WaitAsync(TimeSpan.FromSeconds(5)));
        second.Cancel();
    }

    private sealed class DisposableService : IDisposable
    {
        public bool IsDisposed { get; private set; }
        public void Dispose() => IsDisposed = true;
    }

    [Fact]
    public void LazilyResolvedServiceIsDisposedWithTheScopeThatResolvedTheLazy()
    {
        var services = new ServiceCollection();
        // The service is transient, and AllowLazyInitialization is expected to make
        // Lazy<DisposableService> resolvable.
        services.AddTransient<DisposableService>().AllowLazyInitialization();
        using var provider = services.BuildServiceProvider();

        DisposableService service;
        using (var scope = provider.CreateScope())
        {
            service = scope.ServiceProvider.GetRequiredService<Lazy<DisposableService>>().Value;
            Assert.False(service.IsDisposed);
        }

        // Disposing the scope must also dispose the instance created through the Lazy resolved in
        // that scope.
        Assert.True(service.IsDisposed);
    }

    [Fact]
    public void ChangedSystemEntriesAreSavedAsSystemAndCommonMacroCodeAsCommonMacroCode()
    {
        // Each count for a changed type must carry over to the matching DevOpsSaveType key.
        var result = SaveHostDataService.TransformTypeToDevOpsTypeDictionary(
            new Dictionary<Type, int> { [typeof(SiMon_Classes.clsXNSystem)] = 2, [typeof(SiMon_Classes.clsCommonMacroCode)] = 1 });
        Assert.Equal(2, result[SiMon_Classes.DevOpsSaveType.XNSystem]);
        Assert.Equal(1, result[SiMon_Classes.DevOpsSaveType.CommonMacroCode]);
    }
}
