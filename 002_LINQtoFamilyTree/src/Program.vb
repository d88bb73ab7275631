' Builds a small family tree through a late-bound FamilyTree object, queries it with LINQ, and
' prints the result to the console. Main first hands FamilyTree a block of facts: each person's
' sex, who is married, and who is whose parent. It then hands over a block of rules, each defined
' as a two-name predicate built from the facts and from other rules. Finally it asks for Bart's
' grandfathers and lists each one that has more than one child. Overlaps is the helper the Sibling
' rule uses to compare lists of parents.
Partial Module Module1
    Sub Main()
        ' FamilyTree is typed Object, so every member used on it below is late-bound and
        ' resolved only at run time. Member names are not checked when compiling and
        ' must be spelled the same wherever they are used.
        Dim FamilyTree As Object = New FamilyTree()

        ' The delegate's body runs against whatever object Facts passes in as ft. Every call
        ' inside it is late-bound, so a misspelled fact name fails only at run time.
        FamilyTree.Facts(New Action(Of Object)(Sub(ft)
                                                   ft.Male("Abraham")
                                                   ft.Male("Clancy")
                                                   ft.Male("Herb")
                                                   ft.Male("Homer")
                                                   ft.Male("Bart")
                                                   ft.Female("Mona")
                                                   ft.Female("Jackie")
                                                   ft.Female("Marge")
                                                   ft.Female("Patty")
                                                   ft.Female("Selma")
                                                   ft.Female("Lisa")
                                                   ft.Female("Maggie")
                                                   ft.Female("Ling")

                                                   ' Each marriage is recorded once, in one order only.
                                                   ' The Spouse rule checks both orders so that it
                                                   ' holds either way round.
                                                   ft.Married("Abraham", "Mona")
                                                   ft.Married("Clancy", "Jackie")
                                                   ft.Married("Homer", "Marge")

                                                   ' Parent facts are written as (parent, child). Most
                                                   ' children get one fact per parent, but Ling has
                                                   ' only Selma, so Ling has no father by these rules.
                                                   ft.Parent("Abraham", "Herb")
                                                   ft.Parent("Mona", "Herb")
                                                   ft.Parent("Abraham", "Homer")
                                                   ft.Parent("Mona", "Homer")

                                                   ft.Parent("Clancy", "Marge")
                                                   ft.Parent("Jackie", "Marge")
                                                   ft.Parent("Clancy", "Patty")
                                                   ft.Parent("Jackie", "Patty")
                                                   ft.Parent("Clancy", "Selma")
                                                   ft.Parent("Jackie", "Selma")

                                                   ft.Parent("Homer", "Bart")
                                                   ft.Parent("Marge", "Bart")
                                                   ft.Parent("Homer", "Lisa")
                                                   ft.Parent("Marge", "Lisa")
                                                   ft.Parent("Homer", "Maggie")
                                                   ft.Parent("Marge", "Maggie")

                                                   ft.Parent("Selma", "Ling")
                                               End Sub))

        ' Each rule body calls through the captured FamilyTree variable rather than through f, and
        ' it is evaluated only when the rule is queried. A rule can therefore use a rule assigned
        ' further down, such as Husband using Spouse. Every rule must be assigned before the query
        ' runs.
        FamilyTree.Rules(New Action(Of Object)(Sub(f)
                                                   ' Spouse("Mona", "Abraham") is True through the
                                                   ' reversed Married check, even though only
                                                   ' Married("Abraham", "Mona") was stated.
                                                   f.Spouse = New Func(Of String, String, Boolean)(Function(x, y) FamilyTree.Married(x, y) OrElse FamilyTree.Married(y, x))
                                                   f.Husband = New Func(Of String, String, Boolean)(Function(x, y) FamilyTree.Male(x) AndAlso FamilyTree.Spouse(x, y))
                                                   f.Wife = New Func(Of String, String, Boolean)(Function(x, y) FamilyTree.Female(x) AndAlso FamilyTree.Spouse(x, y))
                                                   f.Father = New Func(Of String, String, Boolean)(Function(x, y) FamilyTree.Male(x) AndAlso FamilyTree.Parent(x, y))
                                                   f.Mother = New Func(Of String, String, Boolean)(Function(x, y) FamilyTree.Female(x) AndAlso FamilyTree.Parent(x, y))
                                                   ' The one-argument Father and Mother results are
                                                   ' passed to Overlaps, so at run time they must
                                                   ' convert to List(Of String). With the facts above,
                                                   ' Homer is male and Marge female, and both are
                                                   ' parents of Bart and of Lisa, so Bart and Lisa are
                                                   ' siblings. The x <> y test stops a person from
                                                   ' counting as their own sibling.
                                                   f.Sibling = New Func(Of String, String, Boolean)(Function(x, y) Overlaps(FamilyTree.Father(x), FamilyTree.Father(y)) AndAlso Overlaps(FamilyTree.Mother(x), FamilyTree.Mother(y)) AndAlso x <> y)
                                                   f.Brother = New Func(Of String, String, Boolean)(Function(x, y) FamilyTree.Male(x) AndAlso FamilyTree.Sibling(x, y))
                                                   f.Sister = New Func(Of String, String, Boolean)(Function(x, y) FamilyTree.Female(x) AndAlso FamilyTree.Sibling(x, y))

                                                   ' Here x must be a parent of one of y's parents. For
                                                   ' example, Abraham is a parent of Homer, who is a
                                                   ' parent of Bart, so Abraham is a grandparent of
                                                   ' Bart.
                                                   f.GrandParent = New Func(Of String, String, Boolean)(Function(x, y) FamilyTree.Parent(x, FamilyTree.Parent(y)))
                                                   f.GrandFather = New Func(Of String, String, Boolean)(Function(x, y) FamilyTree.Male(x) AndAlso FamilyTree.GrandParent(x, y))
                                                   f.GrandMother = New Func(Of String, String, Boolean)(Function(x, y) FamilyTree.Female(x) AndAlso FamilyTree.GrandParent(x, y))

                                                   ' The arguments are swapped from GrandParent, so
                                                   ' GrandChild("Bart", "Abraham") is True.
                                                   f.GrandChild = New Func(Of String, String, Boolean)(Function(x, y) FamilyTree.GrandParent(y, x))
                                                   f.GrandSon = New Func(Of String, String, Boolean)(Function(x, y) FamilyTree.Male(x) AndAlso FamilyTree.GrandChild(x, y))
                                                   f.GrandDaughter = New Func(Of String, String, Boolean)(Function(x, y) FamilyTree.Female(x) AndAlso FamilyTree.GrandChild(x, y))

                                                   ' This is Parent with its arguments swapped, so x is
                                                   ' the child and y the parent.
                                                   f.Child = New Func(Of String, String, Boolean)(Function(x, y) FamilyTree.Parent(y, x))
                                                   f.Son = New Func(Of String, String, Boolean)(Function(x, y) FamilyTree.Male(x) AndAlso FamilyTree.Child(x, y))
                                                   f.Daughter = New Func(Of String, String, Boolean)(Function(x, y) FamilyTree.Female(x) AndAlso FamilyTree.Child(x, y))

                                                   ' The first branch covers a sibling of a parent:
                                                   ' Herb is Homer's sibling, so Herb is Bart's uncle.
                                                   ' The second branch covers a spouse of a parent's
                                                   ' sibling, where one of x's spouse's siblings is a
                                                   ' parent of y.
                                                   f.Uncle = New Func(Of String, String, Boolean)(Function(x, y) FamilyTree.Male(x) AndAlso (FamilyTree.Sibling(x, FamilyTree.Parent(y)) OrElse FamilyTree.Parent(FamilyTree.Sibling(FamilyTree.Spouse(x)), y)))
                                                   f.Aunt = New Func(Of String, String, Boolean)(Function(x, y) FamilyTree.Female(x) AndAlso (FamilyTree.Sibling(x, FamilyTree.Parent(y)) OrElse FamilyTree.Parent(FamilyTree.Sibling(FamilyTree.Spouse(x)), y)))
                                                   ' Here x's parent is an uncle or aunt of y. For
                                                   ' example, Ling's parent Selma is Marge's sibling
                                                   ' and so an aunt of Bart, which makes Ling Bart's
                                                   ' cousin.
                                                   f.Cousin = New Func(Of String, String, Boolean)(Function(x, y) FamilyTree.Uncle(FamilyTree.Parent(x), y) OrElse FamilyTree.Aunt(FamilyTree.Parent(x), y))
                                                   ' Here x's parent is a sibling of y. For example,
                                                   ' Bart's parent Marge is Patty's sibling, so Bart is
                                                   ' Patty's nephew.
                                                   f.Nephew = New Func(Of String, String, Boolean)(Function(x, y) FamilyTree.Male(x) AndAlso FamilyTree.Sibling(FamilyTree.Parent(x), y))
                                                   f.Niece = New Func(Of String, String, Boolean)(Function(x, y) FamilyTree.Female(x) AndAlso FamilyTree.Sibling(FamilyTree.Parent(x), y))

                                                   ' This needs three generations above y. No chain in
                                                   ' the facts is that deep, so with this data no pair
                                                   ' satisfies the great-grand rules.
                                                   f.GreatGrandParent = New Func(Of String, String, Boolean)(Function(x, y) FamilyTree.Parent(x, FamilyTree.GrandParent(y)))
                                                   f.GreatGrandFather = New Func(Of String, String, Boolean)(Function(x, y) FamilyTree.Male(x) AndAlso FamilyTree.GreatGrandParent(x, y))
                                                   f.GreatGrandMother = New Func(Of String, String, Boolean)(Function(x, y) FamilyTree.Female(x) AndAlso FamilyTree.GreatGrandParent(x, y))
                                                   f.GreatGrandChild = New Func(Of String, String, Boolean)(Function(x, y) FamilyTree.Parent(FamilyTree.GrandChild(y), x))
                                                   f.GreatGrandSon = New Func(Of String, String, Boolean)(Function(x, y) FamilyTree.Male(x) AndAlso FamilyTree.GreatGrandChild(x, y))
                                                   f.GreatGrandDaughter = New Func(Of String, String, Boolean)(Function(x, y) FamilyTree.Female(x) AndAlso FamilyTree.GreatGrandChild(x, y))

                                                   ' Clancy is a parent of Marge, who is Homer's
                                                   ' spouse, so Clancy is a parent-in-law of Homer.
                                                   f.ParentInLaw = New Func(Of String, String, Boolean)(Function(x, y) FamilyTree.Parent(x, FamilyTree.Spouse(y)))
                                                   f.FatherInLaw = New Func(Of String, String, Boolean)(Function(x, y) FamilyTree.Male(x) AndAlso FamilyTree.ParentInLaw(x, y))
                                                   f.MotherInLaw = New Func(Of String, String, Boolean)(Function(x, y) FamilyTree.Female(x) AndAlso FamilyTree.ParentInLaw(x, y))
                                                   ' Patty is a sibling of Marge, Homer's spouse, so
                                                   ' Patty is Homer's sister-in-law.
                                                   f.SiblingInLaw = New Func(Of String, String, Boolean)(Function(x, y) FamilyTree.Sibling(x, FamilyTree.Spouse(y)))
                                                   f.BrotherInLaw = New Func(Of String, String, Boolean)(Function(x, y) FamilyTree.Male(x) AndAlso FamilyTree.SiblingInLaw(x, y))
                                                   f.SisterInLaw = New Func(Of String, String, Boolean)(Function(x, y) FamilyTree.Female(x) AndAlso FamilyTree.SiblingInLaw(x, y))
                                                   ' Marge is the spouse of Homer, who is a child of
                                                   ' Abraham, so Marge is Abraham's daughter-in-law.
                                                   f.ChildInLaw = New Func(Of String, String, Boolean)(Function(x, y) FamilyTree.Spouse(x, FamilyTree.Child(y)))
                                                   f.SonInLaw = New Func(Of String, String, Boolean)(Function(x, y) FamilyTree.Male(x) AndAlso FamilyTree.ChildInLaw(x, y))
                                                   f.DaughterInLaw = New Func(Of String, String, Boolean)(Function(x, y) FamilyTree.Female(x) AndAlso FamilyTree.ChildInLaw(x, y))
                                               End Sub))

        ' GrandFather("Bart") returns Object, and CTypeDynamic turns it into a List(Of String) so
        ' the query runs over strings. Children stays late-bound, so its Count is resolved at run
        ' time. If the one-argument form lists every matching name, this yields Abraham and
        ' Clancy. They have two and three children, so both pass the Count > 1 test.
        Dim r = From gc In CTypeDynamic(Of List(Of String))(FamilyTree.GrandFather("Bart"))
                Let Children = FamilyTree.Child(gc)
                Where Children.Count > 1
                Select Name = gc, Children

        For Each e In r
            ' Prints the grandfather's name with his child count in parentheses, then one indented
            ' line per child.
            Console.WriteLine("{0} ({1})", e.Name, e.Children.Count)
            For Each x In e.Children
                Console.WriteLine("  {0}", x)
            Next
            Console.WriteLine()
        Next

        ' The program waits for a key so the console window stays open until the output is read.
        Console.Write("Press any key to continue ...")
        Console.ReadKey()
    End Sub

    ''' <summary>
    ''' True when the two lists share at least one name, so ["Homer"] and ["Homer", "Herb"]
    ''' match. An empty list on either side gives False, and a Nothing list makes Intersect
    ''' throw ArgumentNullException.
    ''' </summary>
    Public Function Overlaps(lst1 As List(Of String), lst2 As List(Of String)) As Boolean
        Return lst1.Intersect(lst2).Any
    End Function

    ''' <summary>
    ''' The input is lowered before title-casing, so "mARGE" becomes "Marge". The result follows the
    ''' current culture's casing rules, and a Nothing str throws on ToLower.
    ''' </summary>
    Public Function ToProper(str As String) As String
        Return Globalization.CultureInfo.CurrentCulture.TextInfo.ToTitleCase(str.ToLower())
    End Function
End Module
