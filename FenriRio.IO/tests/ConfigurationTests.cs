/*
 * Exercises Configuration's WriteTo, ReadFrom and InitLicFile with xUnit. The first two tests each
 * use a new file in the temp folder, and the last uses the default credentials.lic under the
 * common application data folder.
 */
using System;
using System.IO;
using FenriRio.IO;
using Xunit;

public class ConfigurationTests
{
    static readonly string[] Types = { "ad", "dc", "uid", "pw", "guid", "auth" };

    static string NewFile() => Path.Combine(Path.GetTempPath(), Guid.NewGuid() + ".lic");

    [Fact]
    public void KeepsEachSettingBesideTheOthersEncrypted()
    {
        string file = NewFile();
        foreach (string type in Types)
            Assert.True(Configuration.WriteTo(type, "value of " + type, file));

        foreach (string type in Types)
            Assert.Equal("value of " + type, Configuration.ReadFrom(type, file));
        // Each stored value contains "value", so its absence shows that nothing was written as
        // plain text.
        Assert.DoesNotContain("value", File.ReadAllText(file));
    }

    [Fact]
    public void UnknownTypeResetsTheFileAndReadsAsAnError()
    {
        string file = NewFile();
        Configuration.WriteTo("uid", "admin", file);

        // An unknown type makes WriteTo return false, and the uid written before then reads as
        // "0".
        Assert.False(Configuration.WriteTo("user", "admin", file));
        Assert.Equal("0", Configuration.ReadFrom("uid", file));
        Assert.Equal("[Error in content type. return null]", Configuration.ReadFrom("user", file));
    }

    [Fact]
    public void InitLicFileCreatesTheDefaultFileThatWriteToAndReadFromUse()
    {
        string file = Environment.GetFolderPath(Environment.SpecialFolder.CommonApplicationData) + "\\" + System.Windows.Forms.Application.ProductName + "\\credentials.lic";
        File.Delete(file);

        // InitLicFile returns false when it had to create the file, which then has six
        // ';'-separated fields, and it returns true once the file exists.
        Assert.False(Configuration.InitLicFile());
        Assert.Equal(6, File.ReadAllText(file).Split(';').Length);
        Assert.Equal("0", Configuration.ReadFrom("auth"));
        Assert.True(Configuration.InitLicFile());

        Assert.True(Configuration.WriteTo("guid", "1234"));
        Assert.Equal("1234", Configuration.ReadFrom("guid"));
        Assert.Equal("1234", Configuration.ReadFrom("guid", file));
    }
}
