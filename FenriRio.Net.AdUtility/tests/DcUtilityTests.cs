/*
 * Checks DcUtility's lookups of whether any name in a list, given delimited or as an array, is a
 * domain controller of the current domain or of any domain in the current forest.
 */
using System;
using FenriRio.Net.AdUtility;
using Xunit;

// Runs against the stand-in domain EXAMPLE.TEST (stubs/ad-dc), whose only controller is dc1.example.test.
public class DcUtilityTests
{
    [Fact]
    public void FindsControllersOfTheCurrentDomainByShortOrFullNameOrAddress()
    {
        // Without a delimiter the list splits on ';', so with "," the string "dc1;server9" stays
        // one name and matches nothing. A short name, a full DNS name or an address can match,
        // ignoring case and outer spaces.
        Assert.True(DcUtility.DomainControllerExistsInDomain("server9;DC1"));
        Assert.True(DcUtility.DomainControllerExistsInDomain("server9,dc1.EXAMPLE.test", ","));
        Assert.True(DcUtility.DomainControllerExistsInDomain(new[] { "server9", " dc1 " }, null, null, null));
        Assert.True(DcUtility.DomainControllerExistsInDomain("server9; 127.0.0.1"));
        Assert.False(DcUtility.DomainControllerExistsInDomain("server9;server10"));
        Assert.False(DcUtility.DomainControllerExistsInDomain("dc1;server9", ","));
    }

    [Fact]
    public void FindsControllersOfEveryDomainOfTheCurrentForest()
    {
        Assert.True(DcUtility.DomainControllerExistsInForest("server9;dc1.example.test"));
        Assert.True(DcUtility.DomainControllerExistsInForest("server9|Dc1", "|"));
        Assert.False(DcUtility.DomainControllerExistsInForest(new[] { "server9" }, null, null, null));
    }

    [Fact]
    public void QueriesAsTheGivenUserWhenUserPasswordAndDomainAreAllGiven()
    {
        // Read from the AD_PASSWORD environment variable.
        string password = Environment.GetEnvironmentVariable("AD_PASSWORD");
        Assert.True(DcUtility.DomainControllerExistsInDomain("dc1", ";", "Administrator", password, "EXAMPLE"));
        Assert.True(DcUtility.DomainControllerExistsInForest("dc1", ";", "Administrator", password, "EXAMPLE"));
    }
}
