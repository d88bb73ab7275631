' Answers family-relationship queries over an in-memory store of facts through dynamic member
' calls. Facts and Rules hand a fresh Fact or Rule to the caller's lambda: invoking any member on
' that Fact records a fact named after the member, and assigning any member on that Rule registers
' a predicate under that name. Member calls on a FamilyTree then look the predicate up by name and
' either list matching people or test pairs of names. Both lists are Shared, so every FamilyTree
' sees the same facts and rules, and facts must be recorded before the queries that depend on
' them.
Imports System.Dynamic

Partial Module Module1

    Public Class FamilyTree : Inherits DynamicObject

        ''' <summary>
        ''' Shared store read by every rule lambda; Fact instances only append to it.
        ''' </summary>
        Private Shared Property mFacts As New List(Of Fact)
        Private Shared Property mRules As New List(Of Rule)

        ''' <summary>
        ''' The base rules only look up stored facts. Male and Female ignore their second argument,
        ''' so queries can pass Nothing for it.
        ''' </summary>
        Shared Sub New()
            'A person is a parent if that person is the father or mother of someone.
            mRules.Add(New Rule() With {.Name = "Parent", .Definition = Function(x, y) mFacts.Where(Function(f) f.Name = "Parent" AndAlso f.Arguments.First() = x AndAlso f.Arguments.Last() = y).Any()})
            mRules.Add(New Rule() With {.Name = "Married", .Definition = Function(x, y) mFacts.Where(Function(f) f.Name = "Married" AndAlso f.Arguments.First() = x AndAlso f.Arguments.Last() = y).Any()})
            mRules.Add(New Rule() With {.Name = "Male", .Definition = Function(x, y) mFacts.Where(Function(f) f.Name = "Male" AndAlso f.Arguments.First() = x).Any()})
            mRules.Add(New Rule() With {.Name = "Female", .Definition = Function(x, y) mFacts.Where(Function(f) f.Name = "Female" AndAlso f.Arguments.First() = x).Any()})
        End Sub

        ''' <summary>
        ''' The Fact passed in acts as a recorder: members invoked on it add to the shared facts,
        ''' while its own Name and Arguments stay empty.
        ''' </summary>
        Public Sub Facts(action As Action(Of Object))
            action(New Fact)
        End Sub

        Public Sub Rules(action As Action(Of Object))
            action(New Rule)
        End Sub

        Public Overrides Function TryInvokeMember(binder As InvokeMemberBinder, args As Object(), ByRef result As Object) As Boolean

            ' SingleOrDefault throws if two rules share a name, which happens when a Rules lambda
            ' assigns a name that is already registered, such as Parent.
            Dim foundRule = mRules.Where(Function(r) r.Name = binder.Name).SingleOrDefault()

            If foundRule IsNot Nothing Then
                Dim results As New List(Of String)

                'parameters
                Dim parameters As List(Of String)

                ' Each argument may be a single name or a List(Of String), so the results of one
                ' query can feed the next. Every name passes through ToProper before matching.
                If args(0).GetType() Is GetType(String) Then
                    parameters = New List(Of String) From {Module1.ToProper(args(0).ToString())}
                Else
                    parameters = New List(Of String)(CType(args(0), List(Of String)).Select(Function(s) Module1.ToProper(s)))
                End If

                Select Case args.Length - 1
                    Case 0
                        If binder.Name = "Male" OrElse binder.Name = "Female" Then
                            ' Male and Female return a Boolean built from the raw first argument
                            ' instead of a list.
                            result = mRules.Where(Function(r) r.Name = binder.Name).Single().Definition(CStr(args(0)), Nothing)
                        Else
                            For Each p In parameters
                                ' Candidates are the distinct first arguments of all facts, and a
                                ' candidate x is kept when rule(x, p) holds. For example, with a
                                ' Parent fact whose arguments are Tom then Ann, and p equal to
                                ' Ann, Tom is added. Results for several parameters are
                                ' concatenated, so duplicates can appear.
                                results.AddRange(
                                    mFacts.Select(Function(f) f.Arguments.First()).Distinct().Where(Function(name) name <> p AndAlso foundRule.Definition(name, p))
                                )
                            Next

                            result = results
                        End If
                    Case 1

                        Dim secondParameters As List(Of String)

                        If args(1).GetType() Is GetType(String) Then
                            secondParameters = New List(Of String) From {Module1.ToProper(args(1).ToString())}
                        Else
                            secondParameters = New List(Of String)(CType(args(1), List(Of String)).Select(Function(s) Module1.ToProper(s)))
                        End If

                        ' With two arguments, the query asks whether the rule holds for any
                        ' pairing of a first and a second name. The result stays False when either
                        ' list is empty.
                        result = False

                        For Each p In parameters
                            For Each q In secondParameters
                                If foundRule.Definition(p, q) Then
                                    result = True
                                    Exit For
                                End If
                            Next
                        Next

                End Select
            Else
                Throw New ArgumentException(String.Format("The rule {0} is not exist", binder.Name))
            End If

            ' Returning True tells the binder that the call was handled.
            Return True
        End Function

        Class Fact : Inherits DynamicObject

            Public Property Name As String
            Public Property Arguments As New List(Of String)

            Public Overrides Function TryInvokeMember(binder As InvokeMemberBinder, args As Object(), ByRef result As Object) As Boolean
                Select Case args.Length - 1
                    Case 0
                        ' One argument stores a single-name fact such as Male. Two arguments store
                        ' an ordered pair whose first name is the one that rules compare with x.
                        mFacts.Add(New Fact() With {.Name = ToProper(binder.Name), .Arguments = New List(Of String) From {CType(args(0), String)}})
                    Case 1
                        mFacts.Add(New Fact() With {.Name = ToProper(binder.Name), .Arguments = New List(Of String) From {CType(args(0), String), CType(args(1), String)}})
                End Select

                Return True
            End Function

        End Class

        Public Class Rule : Inherits DynamicObject

            Public Property Name As String
            Public Property Definition As Func(Of String, String, Boolean)

            Public Overrides Function TrySetMember(binder As SetMemberBinder, value As Object) As Boolean
                ' The assigned lambda is registered globally, while the receiving Rule object
                ' itself is never stored.
                mRules.Add(New Rule() With {.Name = binder.Name, .Definition = CType(value, Func(Of String, String, Boolean))})

                Return True
            End Function

        End Class

    End Class

End Module
