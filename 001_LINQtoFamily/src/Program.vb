' Builds a small family knowledge base on a late-bound Family object and asks it one kinship
' question. Main first passes Facts a lambda that records gender, parent and marriage facts
' through the object it receives. It then passes Rules a lambda that stores named two-argument
' Boolean predicates, and finally prints the answer to one Cousin query. Rule bodies call back
' through the outer family variable rather than through r, so facts and rules are only looked up
' when a query runs. Both Facts and Rules must therefore have run before any relation is queried.
Partial Module Module1

    ''' <summary>
    ''' Order matters here: the rules use Male, Female, Parent and Married, and the query uses
    ''' Cousin. Moving the query above either block would ask for names that have not been set up
    ''' yet.
    ''' </summary>
    Sub Main()
        ' Declared As Object, so every member call on family is late bound and needs Option Strict
        ' Off. A misspelled fact or rule name only fails at run time.
        Dim family As Object = New Family()
        'Now we call the methode that we want
        family.Facts(New Action(Of Object)(Sub(f)
                         ' Every person gets exactly one gender fact. The gendered rules, such as
                         ' Husband, Father and Uncle, filter on these. Shane has a gender but
                         ' appears in no Parent or Married fact, so no relation fact links him to
                         ' anyone.
                         f.Male("Albertus")
                         f.Male("Albert")
                         f.Male("Ralph")
                         f.Male("Neal")
                         f.Male("Wayne")
                         f.Male("Nate")
                         f.Male("Ian")
                         f.Male("John")
                         f.Male("Sean")
                         f.Male("Kyle")
                         f.Male("Daniel")
                         f.Male("Shane")

                         'Female
                         f.Female("Lydia")
                         ' Lydia, May, Joan, Cleo and Kathy appear below only as parents and
                         ' spouses, never as children. Rules that climb past them through Parent
                         ' find no older generation.
                         f.Female("May")
                         f.Female("Alberta")
                         f.Female("Joan")
                         f.Female("Amy")
                         f.Female("Bethany")
                         f.Female("Debbie")
                         f.Female("Cleo")
                         f.Female("Elizabeth")
                         f.Female("Kathy")
                         f.Female("Martha")

                         'Parent
                         f.Parent("Albertus", "Ralph")
                         ' Parent(x, y) reads as "x is a parent of y", which is how the Father and
                         ' Child rules use it. Every child here has two Parent facts, one in this
                         ' block and one in the block starting with Lydia. Sibling relies on this,
                         ' because it requires both a father and a mother to match.
                         f.Parent("Albert", "Alberta")
                         f.Parent("Ralph", "Neal")
                         f.Parent("Ralph", "Wayne")
                         f.Parent("Ralph", "Martha")

                         ' Amy is Wayne and Joan's only child, while Nate, Ian and Bethany share
                         ' Wayne's brother Neal as their father. These two households hold the
                         ' cousins on Ralph and Alberta's side.
                         f.Parent("Wayne", "Amy")
                         f.Parent("Neal", "Nate")
                         f.Parent("Neal", "Ian")
                         f.Parent("Neal", "Bethany")
                         f.Parent("John", "Debbie")
                         f.Parent("John", "Sean")
                         f.Parent("John", "Elizabeth")
                         ' This fact is the basis of the final query. Daniel's father Sean and
                         ' Ian's mother Debbie are both children of John and Cleo. That makes Sean
                         ' Ian's uncle through the Sibling branch of Uncle, which is the link
                         ' Cousin checks from Daniel's side.
                         f.Parent("Sean", "Kyle")
                         f.Parent("Sean", "Daniel")

                         ' These are the second-parent facts, matching the first block child for
                         ' child. If one is removed, that child has no Mother match, and Sibling
                         ' then fails for them.
                         f.Parent("Lydia", "Ralph")
                         f.Parent("May", "Alberta")
                         f.Parent("Alberta", "Neal")
                         f.Parent("Alberta", "Wayne")
                         f.Parent("Alberta", "Martha")
                         f.Parent("Debbie", "Nate")
                         f.Parent("Debbie", "Ian")
                         f.Parent("Debbie", "Bethany")
                         f.Parent("Cleo", "Debbie")
                         f.Parent("Cleo", "Sean")
                         f.Parent("Cleo", "Elizabeth")
                         f.Parent("Kathy", "Kyle")
                         f.Parent("Kathy", "Daniel")
                         f.Parent("Joan", "Amy")

                         'Married
                         f.Married("Neal", "Debbie")
                         ' Each couple is listed once, in one order only. The Spouse rule tests
                         ' both argument orders, so a reversed Married fact is not needed, and
                         ' ParentInLaw and ChildInLaw go through Spouse.
                         f.Married("Wayne", "Joan")
                         ' Ralph and Alberta are Neal's parents and Neal is married to Debbie.
                         ' ParentInLaw therefore pairs Ralph and Alberta with Debbie as x with y,
                         ' and ChildInLaw pairs Debbie with them.
                         f.Married("Ralph", "Alberta")
                         f.Married("Albertus", "Lydia")
                         f.Married("Albert", "May")
                         f.Married("Sean", "Kathy")
                         f.Married("John", "Cleo")
                     End Sub))


        ' Each rule is a Func(Of String, String, Boolean) stored on r under a relation name.
        ' Because bodies run only when queried, a rule may call rules assigned later in this
        ' block. Several bodies pass a one-argument call such as family.Parent(y) or
        ' family.Father(x) where a name is expected, so their results depend on what Family
        ' returns for those forms. Sibling adds Not x = y so that nobody is their own sibling.
        ' Child, GrandChild and the in-law rules reuse other rules with the arguments swapped
        ' instead of needing new facts.
        family.Rules(New Action(Of Object)(Sub(r)

                         'Spouse
                         r.Spouse = New Func(Of String, String, Boolean)(Function(x, y) family.Married(x, y) OrElse family.Married(y, x))

                         'Husband
                         r.Husband = New Func(Of String, String, Boolean)(Function(x, y) family.Male(x) AndAlso family.Spouse(x, y))

                         'Wife
                         r.Wife = New Func(Of String, String, Boolean)(Function(x, y) family.Female(x) AndAlso family.Spouse(x, y))

                         'Father
                         r.Father = New Func(Of String, String, Boolean)(Function(x, y) family.Male(x) AndAlso family.Parent(x, y))

                         'Mother
                         r.Mother = New Func(Of String, String, Boolean)(Function(x, y) family.Female(x) AndAlso family.Parent(x, y))

                         'Sibling
                         r.Sibling = New Func(Of String, String, Boolean)(Function(x, y) family.Father(x) IsNot Nothing AndAlso family.Mother(x) IsNot Nothing AndAlso family.Father(x) = family.Father(y) AndAlso family.Mother(x) = family.Mother(y) AndAlso Not x = y)

                         'Brother
                         r.Brother = New Func(Of String, String, Boolean)(Function(x, y) family.Male(x) AndAlso family.Sibling(x, y))

                         'Sister
                         r.Sister = New Func(Of String, String, Boolean)(Function(x, y) family.Female(x) AndAlso family.Sibling(x, y))

                         'grandparent
                         r.GrandParent = New Func(Of String, String, Boolean)(Function(x, y) family.Parent(x, family.Parent(y)))

                         'grandFather
                         r.GrandFather = New Func(Of String, String, Boolean)(Function(x, y) family.Male(x) AndAlso family.GrandParent(x, y))

                         'grandMother
                         r.GrandMother = New Func(Of String, String, Boolean)(Function(x, y) family.Female(x) AndAlso family.GrandParent(x, y))

                         'grandChild
                         r.GrandChild = New Func(Of String, String, Boolean)(Function(x, y) family.GrandParent(y, x))

                         'grandSon
                         r.GrandSon = New Func(Of String, String, Boolean)(Function(x, y) family.Male(x) AndAlso family.GrandChild(x, y))

                         'granddaugther
                         r.GrandDaughter = New Func(Of String, String, Boolean)(Function(x, y) family.Female(x) AndAlso family.GrandChild(x, y))

                         'child
                         r.Child = New Func(Of String, String, Boolean)(Function(x, y) family.Parent(y, x))

                         'Son
                         r.Son = New Func(Of String, String, Boolean)(Function(x, y) family.Male(x) AndAlso family.Child(x, y))

                         'Daugther
                         r.Daughter = New Func(Of String, String, Boolean)(Function(x, y) family.Female(x) AndAlso family.Child(x, y))


                         'Uncle
                         r.Uncle = New Func(Of String, String, Boolean)(Function(x, y) family.Male(x) AndAlso (family.Sibling(x, family.Parent(y)) OrElse family.Parent(family.Sibling(family.Spouse(x)), y)))

                         'Aunt
                         r.Aunt = New Func(Of String, String, Boolean)(Function(x, y) family.Female(x) AndAlso (family.Sibling(x, family.Parent(y)) OrElse family.Parent(family.Sibling(family.Spouse(x)), y)))

                         'cousin
                         r.Cousin = New Func(Of String, String, Boolean)(Function(x, y) family.Uncle(family.Parent(x), y) OrElse family.Aunt(family.Parent(x), y))


                         'Nephew
                         r.Nephew = New Func(Of String, String, Boolean)(Function(x, y) family.Male(x) AndAlso family.Sibling(family.Parent(x), y))

                         'Niece
                         r.Niece = New Func(Of String, String, Boolean)(Function(x, y) family.Female(x) AndAlso family.Sibling(family.Parent(x), y))

                         'GreatGrandParent
                         r.GreatGrandParent = New Func(Of String, String, Boolean)(Function(x, y) family.Parent(x, family.GrandParent(y)))

                         'GreatGrandF
                         r.GreatGrandFather = New Func(Of String, String, Boolean)(Function(x, y) family.Male(x) AndAlso family.GreatGrandParent(x, y))

                         'greatgrandmoher
                         r.GreatGrandMother = New Func(Of String, String, Boolean)(Function(x, y) family.Female(x) AndAlso family.GreatGrandParent(x, y))

                         'greatgrandChild
                         r.GreatGrandChild = New Func(Of String, String, Boolean)(Function(x, y) family.Parent(family.GrandChild(y), x))

                         'great grand son
                         r.GreatGrandSon = New Func(Of String, String, Boolean)(Function(x, y) family.Male(x) AndAlso family.GreatGrandChild(x, y))

                         'greatgranddaugher
                         r.GreatGrandDaughter = New Func(Of String, String, Boolean)(Function(x, y) family.Female(x) AndAlso family.GreatGrandChild(x, y))

                         'parent in law
                         r.ParentInLaw = New Func(Of String, String, Boolean)(Function(x, y) family.Parent(x, family.Spouse(y)))

                         'fatherinlaw
                         r.FatherInLaw = New Func(Of String, String, Boolean)(Function(x, y) family.Male(x) AndAlso family.ParentInLaw(x, y))

                         'motherinlaw
                         r.MotherInLaw = New Func(Of String, String, Boolean)(Function(x, y) family.Female(x) AndAlso family.ParentInLaw(x, y))

                         'childInlaw
                         r.ChildInLaw = New Func(Of String, String, Boolean)(Function(x, y) family.Spouse(x, family.Child(y)))

                         'sonInLaw
                         r.SonInLaw = New Func(Of String, String, Boolean)(Function(x, y) family.Male(x) AndAlso family.ChildInLaw(x, y))

                         'daugtherinlaw
                         r.DaughterInLaw = New Func(Of String, String, Boolean)(Function(x, y) family.Female(x) AndAlso family.ChildInLaw(x, y))

                     End Sub))

        'testing one
        Console.WriteLine(family.Cousin("Daniel", "Ian"))

        ' Write keeps the cursor on the prompt line. ReadKey below then blocks until a key is
        ' pressed, so the printed Boolean stays visible before Main returns and the console
        ' closes.
        Console.Write("Press any key to continue ...")
        Console.ReadKey()


    End Sub

End Module
