''' <summary>
''' Checks the FamilyTree program's printed output and the tree's queries: names in any letter case
''' match, a second instance sees the same facts, and an unknown rule raises ArgumentException. The
''' shared constructor adds three facts once for all tests.
''' </summary>
Public Class FamilyTreeTests

    ' FamilyTree's facts and rules are Shared, so the ones this FamilyTree gets serve every test.
    Private Shared ReadOnly tree As Object = New LINQ_to_Family_Tree.Module1.FamilyTree()

    Shared Sub New()
        tree.Facts(New Action(Of Object)(Sub(ft)
                                             ft.Male("Homer")
                                             ft.Male("Bart")
                                             ft.Parent("Homer", "Bart")
                                         End Sub))
    End Sub

    <Fact>
    Sub ProgramPrintsBartsGrandfathersWithTheirChildren()
        Dim expected = String.Join(Environment.NewLine,
                                   "Abraham (2)", "  Herb", "  Homer", "",
                                   "Clancy (3)", "  Marge", "  Patty", "  Selma", "",
                                   "Press any key to continue ...")
        Assert.Equal(expected, ProgramOutput.Run("LINQtoFamilyTree.dll"))
    End Sub

    <Fact>
    Sub QueryNamesAreProperCased()
        ' The lookup name is mixed case, yet the expected answer is the stored form Homer.
        Assert.Equal(New List(Of String) From {"Homer"}, tree.Parent(New List(Of String) From {"bART"}))
        Assert.True(tree.Parent("HOMER", "bart"))
        Assert.False(tree.Parent("bart", "homer"))
    End Sub

    <Fact>
    Sub SecondTreeAnswersBuiltInRules()
        Dim second As Object = New LINQ_to_Family_Tree.Module1.FamilyTree()
        ' Passes only because the facts added through tree are visible to this new instance.
        Assert.True(second.Parent("Homer", "Bart"))
    End Sub

    <Fact>
    Sub UnknownRuleThrows()
        Dim e = Assert.Throws(Of ArgumentException)(Sub() tree.Grandma("Bart"))
        Assert.Equal("The rule Grandma is not exist", e.Message)
    End Sub

End Class
