Imports Albezo.CommonServices.CPCache
Imports Xunit

Public Class FeatureTests

    Private Shared ReadOnly ResourceId As New Guid("30000003-0000-0000-0000-0000000000ab")

    Public Sub New()
        ' The feature letters per browser as FindAllFeaturesByResource gives them ("|A" for an
        ' admin feature), cached under the resource id the way the feature cache keeps them.
        Dim features As New Dictionary(Of String, String) From {{"B073", "ECF"}, {"B364", "C"}, {"A001", "E|A"}}
        MemCache(Of Dictionary(Of String, String)).CachePut(ResourceId.ToString().ToUpper(), features, CacheRegion.ResourceFeature, Nothing, False, True, CacheSerializer.Json)
    End Sub

    <Fact>
    Public Sub FeaturesAreCheckedForTheBrowserInUse()
        ' Outside a request the browser counts as Internet Explorer ("E").
        Dim braced As String = "{" & ResourceId.ToString() & "}"
        Assert.True(CPFeatures.CheckFeature(braced, "B073"))
        Assert.False(CPFeatures.CheckFeature(ResourceId, "B364"))
        Assert.False(CPFeatures.CheckFeature(ResourceId, "B999"))

        ' ";" or "," separate alternatives, "&" joins codes that must all hold.
        Assert.True(CPFeatures.CheckFeatures(ResourceId, "B364;B073"))
        Assert.True(CPFeatures.CheckFeatures(ResourceId, "B073&A001"))
        Assert.False(CPFeatures.CheckFeatures(ResourceId, "B073&B364"))
        Assert.True(CPFeatures.CheckFeatures(ResourceId, ""))

        Assert.True(CPFeatures.CheckUserHasAdminFeature(ResourceId))
        Assert.Equal({"A001", "B073"}, CPFeatures.GetResourceFeatures(braced).Keys.Cast(Of String).OrderBy(Function(k) k))
        Assert.Equal({"B073"}, CPFeatures.GetResourceFeatures(braced, "B073,B364"))
    End Sub

    <Fact>
    Public Sub RolesHoldTheirFeaturesByCode()
        Dim features As New Features
        features.AddFeature(New Feature("B073", "Create projects", ""))
        features.AddFeature(New Feature("B364"))
        Assert.True(features.FeatureExists("B073"))
        Assert.False(features.FeatureExists("b073"))
        Assert.Null(features.FeatureItem("B999"))
        Assert.Equal({"B073", "B364"}, features.Cast(Of Feature).Select(Function(f) f.FeatureCode).OrderBy(Function(c) c))
        Assert.Throws(Of ArgumentException)(Sub() features.AddFeature(New Feature("B073")))

        ' The role list itself comes from the database (the error is passed on with the server's message).
        Assert.Contains("SNI", Assert.ThrowsAny(Of Exception)(Function() New Roles()).Message)
    End Sub

End Class
