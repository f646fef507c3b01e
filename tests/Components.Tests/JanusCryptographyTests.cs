using System;
using Janus.Cryptography;
using Xunit;

public class JanusCryptographyTests
{
    // The maker's native library is not among the assembly's resources, so the wrapper's first
    // step, reading the resource, meets a null stream: with no key (a new crypto object) and with
    // a stored key (an object rebuilt from it) alike, before anything reaches native code.
    [Theory]
    [InlineData(null)]
    [InlineData("stored key")]
    public void ConstructionStopsWhereTheNativeLibraryIsRead(string key)
    {
        var ex = Assert.Throws<NullReferenceException>(() => new RemoteAgentSettingsCrypto("system", "computer", key));
        Assert.Equal("checkLibraryLoad", ex.TargetSite.Name);
        Assert.Equal(IntPtr.Size == 8 ? "GALRIZOCrypto64" : "GALRIZOCrypto32", ex.TargetSite.DeclaringType.Name);
    }
}
