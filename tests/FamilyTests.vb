''' <summary>
''' Tests Family through late-bound calls: two-argument yes/no queries, one-argument lookups and the
''' built program's console output. The shared constructor loads one small family and a Father rule
''' into Family's shared lists once, before any test runs.
''' </summary>
Public Class FamilyTests

    ' Family's facts and rules are Shared, so the ones this Family gets serve every test.
    Private Shared ReadOnly family As Object = New LINQ_to_Family.Module1.Family()

    Shared Sub New()
        family.Facts(New Action(Of Object)(Sub(f)
                                               f.Male("Tom")
                                               f.Female("Ann")
                                               f.Male("Kid")
                                               f.Parent("Tom", "Kid")
                                               f.Parent("Ann", "Kid")
                                               f.Married("Tom", "Ann")
                                           End Sub))
        family.Rules(New Action(Of Object)(Sub(r)
                                               ' Father is not built in, so it is registered here;
                                               ' running only once keeps its name unique for the
                                               ' Single lookup.
                                               r.Father = New Func(Of String, String, Boolean)(Function(x, y) family.Male(x) AndAlso family.Parent(x, y))
                                           End Sub))
    End Sub

    <Fact>
    Sub ProgramPrintsThatDanielAndIanAreCousins()
        Assert.Equal("True" & Environment.NewLine & "Press any key to continue ...", ProgramOutput.Run("LINQtoFamily.dll"))
    End Sub

    <Fact>
    Sub TwoArgumentQueryMatchesRecordedPairsOnly()
        Assert.True(family.Married("Tom", "Ann"))
        ' The built-in Married rule checks argument order, so the reversed pair is False.
        Assert.False(family.Married("Ann", "Tom"))
        Assert.True(family.Parent(New List(Of String) From {"Nobody", "Ann"}, "Kid"))
    End Sub

    <Fact>
    Sub OneArgumentQueryAnswersByRule()
        ' Tom's Male fact and Ann's Female fact are met first, and Distinct drops Tom's repeat
        ' from the Parent fact.
        Assert.Equal(New List(Of String) From {"Tom", "Ann"}, family.Parent("Kid"))
        Assert.Equal("Tom", CStr(family.Father("Kid")))
        Assert.Null(family.Father("Tom"))
        Assert.True(family.Male("Kid"))
        Assert.False(family.Male("Ann"))
    End Sub

    <Fact>
    Sub SecondFamilyAnswersBuiltInRules()
        Dim second As Object = New LINQ_to_Family.Module1.Family()
        Assert.True(second.Parent("Tom", "Kid"))
    End Sub

End Class
