/*
 * Makes every test class in collection "site" share one Site, started once.
 */
using TestSupport;
using Xunit;

[CollectionDefinition("site")]
public class SiteCollection : ICollectionFixture<Site> { }
