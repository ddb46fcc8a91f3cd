using System;
using System.Collections;
using System.Configuration.Install;
using WelvaLix.InstallClassLib;
using Xunit;

public class InstallClassRegAsmTests
{
    static InstallClassRegAsm Installer(params string[] args)
    {
        return new InstallClassRegAsm { Context = new InstallContext(null, args) };
    }

    // Setup hands the library's path in "name"; the step loads it and reaches COM registration,
    // which Mono does not have.
    [Fact]
    public void InstallAndUninstall_LoadTheNamedAssemblyAndReachRegistration()
    {
        string path = typeof(InstallClassRegAsm).Assembly.Location;
        Assert.Throws<NotImplementedException>(() => Installer("name=" + path).Install(new Hashtable()));
        Assert.Throws<NotImplementedException>(() => Installer("name=" + path).Uninstall(new Hashtable()));
    }

    [Fact]
    public void Install_WithoutName_Fails()
    {
        Assert.Throws<NullReferenceException>(() => Installer().Install(new Hashtable()));
    }
}
