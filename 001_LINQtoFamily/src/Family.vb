''' <summary>
''' Implements a small family-relationship query engine on late binding, with facts and rules kept
''' in two shared lists that every Family instance sees. Callers register facts by calling Male,
''' Female, Parent or Married on the object handed to Facts. They define extra rules by assigning
''' two-string Boolean lambdas to any member name on the object handed to Rules. Any other method
''' called on a Family reaches TryInvokeMember, which finds the rule of that name and either tests
''' it or uses it to list matching people. Rules read mFacts each time they run, so a query sees
''' only the facts added before it.
''' </summary>
Module Module1

    Public Class Family
        Inherits System.Dynamic.DynamicObject

        Public Class Fact

            Public Sub New()
            End Sub

            Public Property Name As String
            ''' <summary>
            ''' Single-name facts hold one element, so First and Last both return it; two-name facts
            ''' keep the given order, which the built-in rules read as (x, y).
            ''' </summary>
            Public Property Arguments As New List(Of String)

            ''' <summary>
            ''' Being nested, Fact writes straight into Family's shared list, so the Fact instance
            ''' stays empty and only serves as a target for these calls.
            ''' </summary>
            Public Sub Male(ByVal name As String)
                'Male
                mFacts.Add(
                    New Fact With {
                    .Name = "Male",
                    .Arguments = New List(Of String) From {
            name
        }
                    })
            End Sub

            Public Sub Female(ByVal name As String)
                'Female
                mFacts.Add(
                    New Fact With {
                    .Name = "Female",
                    .Arguments = New List(Of String) From {
            name
        }
                    })
            End Sub

            ''' <summary>
            ''' Stored as (parentName, name), so the built-in Parent rule is true for Parent(parent,
            ''' child).
            ''' </summary>
            Public Sub Parent(ByVal parentName As String, ByVal name As String)
                mFacts.Add(
                    New Fact With {
                        .Name = "Parent",
                        .Arguments = New List(Of String) From {
                            parentName,
                            name
                        }
                    }
                )
            End Sub

            Public Sub Married(ByVal marriedName As String, ByVal name As String)
                mFacts.Add(
                        New Fact With {
                         .Name = "Married",
                         .Arguments = New List(Of String) From {
                             marriedName,
                             name
                         }
                     }
                 )
            End Sub
        End Class

        Public Class Rule
            Inherits System.Dynamic.DynamicObject
            Public Property Name As String
            Public Property Definition As Func(Of String, String, Boolean)

            ''' <summary>
            ''' Assigning any member, such as rules.Grandparent = lambda, registers a new rule under
            ''' that member name instead of storing a value here. A value that is not Func(Of
            ''' String, String, Boolean) makes CType throw, and reusing a name makes later calls of
            ''' that name throw in Single.
            ''' </summary>
            Public Overrides Function TrySetMember(binder As System.Dynamic.SetMemberBinder, value As Object) As Boolean
                mRules.Add(
    New Rule With {
    .Name = binder.Name,
    .Definition = CType(value, Func(Of String, String, Boolean))
        }
            )
                Return True
            End Function
        End Class

        Private Shared Property mFacts As New List(Of Fact)
        ''' <summary>
        ''' Rule names must be unique here, because lookups by name use Single, which throws on
        ''' duplicates; the four built-in rules are added once, when Family is first used.
        ''' </summary>
        Private Shared Property mRules As New List(Of Rule)

        ''' <summary>
        ''' Male and Female ignore their second argument, which is why TryInvokeMember passes
        ''' Nothing as y for them.
        ''' </summary>
        Shared Sub New()
            mRules.Add(
        New Rule With {
            .Name = "Parent",
            .Definition = Function(x, y) mFacts.Any(Function(f) f.Name = "Parent" AndAlso f.Arguments.First = x AndAlso f.Arguments.Last = y)
        }
    )
            mRules.Add(
    New Rule With {
    .Name = "Married",
    .Definition = Function(x, y) mFacts.Any(Function(f) f.Name = "Married" AndAlso f.Arguments.First = x AndAlso f.Arguments.Last = y)
        }
)
            mRules.Add(
New Rule With {
.Name = "Male",
.Definition = Function(x, y) mFacts.Any(Function(f) f.Name = "Male" AndAlso f.Arguments.First = x)
    }
)
            mRules.Add(
New Rule With {
.Name = "Female",
.Definition = Function(x, y) mFacts.Any(Function(f) f.Name = "Female" AndAlso f.Arguments.First = x)
    }
)
        End Sub

        ''' <summary>
        ''' The parameter is typed Object so that calls inside the lambda are late-bound; the object
        ''' is then dropped because the data lives in shared lists.
        ''' </summary>
        Public Sub Facts(action As Action(Of Object))
            action(New Fact())
        End Sub

        Public Sub Rules(action As Action(Of Object))
            action(New Rule())
        End Sub

        Public Overrides Function TryInvokeMember(binder As System.Dynamic.InvokeMemberBinder, args() As Object, ByRef result As Object) As Boolean
            ' One argument lists or tests; two arguments check a relationship; any other count
            ' leaves result as Nothing yet still reports success.
            Select Case args.Length
                Case 1
                    ' Single throws if no rule, or more than one, has the called name.
                    Dim definition = (From rule In mRules
                                      Where rule.Name = binder.Name).Single.Definition
                    If binder.Name = "Male" OrElse binder.Name = "Female" Then
                        result = (From rule In mRules
                                  Where rule.Name = binder.Name).Single.Definition.Invoke(CStr(args(0)), Nothing)
                    Else
                        Dim results As New List(Of String)
                        Dim names As List(Of String)
                        ' Accepts either one name or a List(Of String), such as an earlier query's
                        ' result, so queries can be chained; other types fail in the cast.
                        If (args(0).GetType Is GetType(String)) Then
                            names = New List(Of String)
                            names.Add(CStr(args(0)))
                        Else
                            names = New List(Of String)(CType(args(0), List(Of String)))
                        End If

                        For Each name In names
                            ' Candidates are the first argument of every fact of any kind, and
                            ' Distinct removes repeats per name. With Parent("Tom","Ann") and
                            ' Male("Tom"), Parent("Ann") tests "Tom" twice and both pass, yet
                            ' yields "Tom" once.
                            results.AddRange(mFacts.Where(Function(f) definition.Invoke(f.Arguments.First, name)).Select(Function(f) f.Arguments.First).Distinct)
                        Next

                        ' Father and Mother give one string, the first match, or Nothing; other
                        ' names return the whole list, which may repeat a person found through
                        ' several input names.
                        If binder.Name = "Father" OrElse binder.Name = "Mother" Then
                            If results.Count = 0 Then
                                result = Nothing
                            Else
                                result = results.First
                            End If
                        Else
                            result = results
                        End If
                    End If
                Case 2
                    Dim r = (From rule In mRules
                             Where rule.Name = binder.Name).SingleOrDefault

                    Dim arg0 As List(Of String)
                    If (args(0).GetType Is GetType(String)) Then
                        arg0 = New List(Of String)
                        arg0.Add(CStr(args(0)))
                    Else
                        arg0 = New List(Of String)(CType(args(0), List(Of String)))
                    End If

                    Dim arg1 As List(Of String)
                    If (args(1).GetType Is GetType(String)) Then
                        arg1 = New List(Of String)
                        arg1.Add(CStr(args(1)))
                    Else
                        arg1 = New List(Of String)(CType(args(1), List(Of String)))
                    End If

                    ' Tests every pair from both lists; Exit Select leaves on the first pair that
                    ' holds, skipping the False below. Married({"Ann","Bob"}, "Tom") is True if
                    ' either was recorded as married to Tom in that order.
                    For Each x In arg0
                        For Each y In arg1
                            If r.Definition.Invoke(x, y) Then
                                result = True
                                Exit Select
                            End If
                        Next
                    Next
                    result = False
            End Select
            ' Always reports the member as handled, so problems surface as exceptions from Single
            ' or the casts, not as missing-member errors.
            Return True
        End Function
    End Class

End Module
