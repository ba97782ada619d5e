Imports Xunit

' The tests share the module's globals, so none runs beside another.
<Assembly: CollectionBehavior(DisableTestParallelization:=True)>

Public Class SortingTests
    <Fact>
    Public Sub SortsDrivesByModel()
        ' Matching ignores case, and the second model also counts as Dalvetia while the third, of
        ' another make, does not.
        Assert.True(IsDalvetia("st3500418as"))
        Assert.True(IsDalvetia("Maxtor 6L250S0"))
        Assert.False(IsDalvetia("WDC WD5000AAKS"))
        Assert.True(IsMaxtor("maxtor 6y080p0"))
        Assert.False(IsMaxtor("ST3500418AS"))

        ' Models ending AS or NS and the unit name without an ST model are SATA; the 10K model,
        ' the SS model and the name containing SAS are not.
        Assert.True(IsSATA("ST3500418AS"))
        Assert.True(IsSATA("ST31000524NS"))
        Assert.True(IsSATA("FreeAgent GoFlex"))
        Assert.False(IsSATA("ATLAS 10K V"))
        Assert.False(IsSATA("ST3300657SS"))
        Assert.False(IsSATA("ST300MM0006 SAS"))

        ' An LC suffix and the 15K model are SCSI, SS is SAS and FC is Fibre Channel.
        Assert.True(IsSCSI("ST3300007LC"))
        Assert.True(IsSCSI("ATLAS 15K II"))
        Assert.True(IsSAS("ST3300657SS"))
        Assert.True(IsFiberChannel("ST3300657FC"))

        ' An A suffix means PATA, but AS and SS models do not.
        Assert.True(IsPATA("ST3160215A"))
        Assert.False(IsPATA("ST3500418AS"))
        Assert.False(IsPATA("ST3300657SS"))
    End Sub
End Class
