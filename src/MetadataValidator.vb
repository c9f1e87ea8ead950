' Walks an Entity Framework command tree and answers whether a skip node appears anywhere in it.
' Each Visit override returns the Or of its children's results, and leaf nodes return False. The
' skip override returns True after still descending into its own parts. Children are evaluated in
' separate statements or through the non-short-circuit Or, so the whole tree is always walked even
' once a True has been found. Apply expressions, and any node type without its own override, raise
' NotSupportedException. XmlNodeReporter packs an XML node and two lists into an argument array
' and hands them to ScriptHost.
Imports System.Data.Entity.Core.Common.CommandTrees
Imports System.Data.Entity.Core.Metadata.Edm
Imports System.Xml

Friend NotInheritable Class SkipExpressionDetector
    Inherits DbExpressionVisitor(Of Boolean)

    ''' <summary>
    ''' Private, so instances can be created only from inside this class.
    ''' </summary>
    Private Sub New()
    End Sub

    ''' <summary>
    ''' An aggregate counts as containing a skip only if one of its argument expressions does.
    ''' </summary>
    Private Function VisitAggregate(e As DbAggregate) As Boolean
        Return VisitExpressions(e.Arguments)
    End Function

    Private Function VisitAggregates(es As IList(Of DbAggregate)) As Boolean
        Return VisitAll(Of DbAggregate)(AddressOf VisitAggregate, es)
    End Function

    ''' <summary>
    ''' Both sides are visited in separate statements before combining, so the right side is walked
    ''' even when the left already returned True.
    ''' </summary>
    Private Function VisitBinary(e As DbBinaryExpression) As Boolean
        Dim flag As Boolean = VisitExpression(e.Left)
        Dim flag2 As Boolean = VisitExpression(e.Right)
        Return flag Or flag2
    End Function

    ''' <summary>
    ''' Optional children that are Nothing, such as a case with no Else or a like with no Escape,
    ''' count as False instead of failing.
    ''' </summary>
    Private Function VisitExpression(e As DbExpression) As Boolean
        If e Is Nothing Then
            Return False
        End If
        ' Accept calls back into the Visit overload that matches the node's runtime type, which is
        ' how the recursion reaches every override below.
        Return e.Accept(Of Boolean)(Me)
    End Function

    Private Function VisitBinding(e As DbExpressionBinding) As Boolean
        Return VisitExpression(e.Expression)
    End Function

    Private Function VisitBindings(es As IList(Of DbExpressionBinding)) As Boolean
        Return VisitAll(Of DbExpressionBinding)(AddressOf VisitBinding, es)
    End Function

    Private Function VisitExpressions(es As IList(Of DbExpression)) As Boolean
        Return VisitAll(Of DbExpression)(AddressOf VisitExpression, es)
    End Function

    ''' <summary>
    ''' Folds a predicate over a list. An empty list gives False. For results False, True, False,
    ''' the flag becomes True at the second element and stays True, and the third element is still
    ''' visited.
    ''' </summary>
    Private Shared Function VisitAll(Of TElementType)(action As ElementPredicate(Of TElementType), es As IList(Of TElementType)) As Boolean
        Dim flag As Boolean = False
        For Each e As TElementType In es
            ' Every element is invoked, because the result is combined with Or rather than OrElse.
            Dim flag2 As Boolean = action.Invoke(e)
            flag = flag Or flag2
        Next
        Return flag
    End Function

    Private Function VisitSortClause(e As DbSortClause) As Boolean
        Return VisitExpression(e.Expression)
    End Function

    Private Function VisitSortClauses(es As IList(Of DbSortClause)) As Boolean
        Return VisitAll(Of DbSortClause)(AddressOf VisitSortClause, es)
    End Function

    Private Function VisitUnary(e As DbUnaryExpression) As Boolean
        Return VisitExpression(e.Argument)
    End Function

    Public Overrides Function Visit(e As DbAndExpression) As Boolean
        Return VisitBinary(e)
    End Function

    Public Overrides Function Visit(e As DbApplyExpression) As Boolean
        ' Apply expressions are rejected outright rather than searched.
        Throw New NotSupportedException(StringResolver.Lookup(-2107949644))
    End Function

    Public Overrides Function Visit(e As DbArithmeticExpression) As Boolean
        Return VisitExpressions(e.Arguments)
    End Function

    Public Overrides Function Visit(e As DbCaseExpression) As Boolean
        ' The When and Then lists are walked independently, so a skip in any branch condition, any
        ' result or the Else sets the result.
        Dim flag As Boolean = VisitExpressions(e.When)
        Dim flag2 As Boolean = VisitExpressions(e.Then)
        Dim flag3 As Boolean = VisitExpression(e.Else)
        Return flag Or flag2 Or flag3
    End Function

    Public Overrides Function Visit(e As DbCastExpression) As Boolean
        Return VisitUnary(e)
    End Function

    Public Overrides Function Visit(e As DbComparisonExpression) As Boolean
        Return VisitBinary(e)
    End Function

    ''' <summary>
    ''' Constants, nulls, parameter references, variable references and scans are leaves, so they
    ''' contribute False.
    ''' </summary>
    Public Overrides Function Visit(e As DbConstantExpression) As Boolean
        Return False
    End Function

    Public Overrides Function Visit(e As DbCrossJoinExpression) As Boolean
        Return VisitBindings(e.Inputs)
    End Function

    Public Overrides Function Visit(e As DbDerefExpression) As Boolean
        Return VisitUnary(e)
    End Function

    Public Overrides Function Visit(e As DbDistinctExpression) As Boolean
        Return VisitUnary(e)
    End Function

    Public Overrides Function Visit(e As DbElementExpression) As Boolean
        Return VisitUnary(e)
    End Function

    Public Overrides Function Visit(e As DbEntityRefExpression) As Boolean
        Return VisitUnary(e)
    End Function

    Public Overrides Function Visit(e As DbExceptExpression) As Boolean
        Dim flag As Boolean = VisitExpression(e.Left)
        Dim flag2 As Boolean = VisitExpression(e.Right)
        Return flag Or flag2
    End Function

    Public Overrides Function Visit(e As DbExpression) As Boolean
        ' Fallback for any node type that has no override here. The message carries the node's
        ' full type name.
        Throw New NotSupportedException(e.GetType().FullName)
    End Function

    Public Overrides Function Visit(e As DbFilterExpression) As Boolean
        Dim flag As Boolean = VisitBinding(e.Input)
        Dim flag2 As Boolean = VisitExpression(e.Predicate)
        Return flag Or flag2
    End Function

    Public Overrides Function Visit(e As DbFunctionExpression) As Boolean
        Return VisitExpressions(e.Arguments)
    End Function

    Public Overrides Function Visit(e As DbGroupByExpression) As Boolean
        ' Group-by input is read through its Expression property and sent to VisitExpression, not
        ' VisitBinding, since this input is not passed as a DbExpressionBinding.
        Dim flag As Boolean = VisitExpression(e.Input.Expression)
        Dim flag2 As Boolean = VisitExpressions(e.Keys)
        Dim flag3 As Boolean = VisitAggregates(e.Aggregates)
        Return flag Or flag2 Or flag3
    End Function

    Public Overrides Function Visit(e As DbIntersectExpression) As Boolean
        Dim flag As Boolean = VisitExpression(e.Left)
        Dim flag2 As Boolean = VisitExpression(e.Right)
        Return flag Or flag2
    End Function

    Public Overrides Function Visit(e As DbIsEmptyExpression) As Boolean
        Return VisitUnary(e)
    End Function

    Public Overrides Function Visit(e As DbIsNullExpression) As Boolean
        Return VisitUnary(e)
    End Function

    Public Overrides Function Visit(e As DbIsOfExpression) As Boolean
        Return VisitUnary(e)
    End Function

    Public Overrides Function Visit(e As DbJoinExpression) As Boolean
        Dim flag As Boolean = VisitBinding(e.Left)
        Dim flag2 As Boolean = VisitBinding(e.Right)
        Dim flag3 As Boolean = VisitExpression(e.JoinCondition)
        Return flag Or flag2 Or flag3
    End Function

    Public Overrides Function Visit(e As DbLikeExpression) As Boolean
        Dim flag As Boolean = VisitExpression(e.Argument)
        Dim flag2 As Boolean = VisitExpression(e.Pattern)
        Dim flag3 As Boolean = VisitExpression(e.Escape)
        Return flag Or flag2 Or flag3
    End Function

    Public Overrides Function Visit(e As DbLimitExpression) As Boolean
        ' Only the limited argument is visited. The limit value itself is not searched.
        Return VisitExpression(e.Argument)
    End Function

    Public Overrides Function Visit(e As DbNewInstanceExpression) As Boolean
        Return VisitExpressions(e.Arguments)
    End Function

    Public Overrides Function Visit(e As DbNotExpression) As Boolean
        Return VisitUnary(e)
    End Function

    Public Overrides Function Visit(e As DbNullExpression) As Boolean
        Return False
    End Function

    Public Overrides Function Visit(e As DbOfTypeExpression) As Boolean
        Return VisitUnary(e)
    End Function

    Public Overrides Function Visit(e As DbOrExpression) As Boolean
        Return VisitBinary(e)
    End Function

    Public Overrides Function Visit(e As DbParameterReferenceExpression) As Boolean
        Return False
    End Function

    Public Overrides Function Visit(e As DbProjectExpression) As Boolean
        Dim flag As Boolean = VisitBinding(e.Input)
        Dim flag2 As Boolean = VisitExpression(e.Projection)
        Return flag Or flag2
    End Function

    Public Overrides Function Visit(e As DbPropertyExpression) As Boolean
        ' Instance may be Nothing, and VisitExpression turns that into False.
        Return VisitExpression(e.Instance)
    End Function

    Public Overrides Function Visit(e As DbQuantifierExpression) As Boolean
        Dim flag As Boolean = VisitBinding(e.Input)
        Dim flag2 As Boolean = VisitExpression(e.Predicate)
        Return flag Or flag2
    End Function

    Public Overrides Function Visit(e As DbRefExpression) As Boolean
        Return VisitUnary(e)
    End Function

    Public Overrides Function Visit(e As DbRefKeyExpression) As Boolean
        Return VisitUnary(e)
    End Function

    Public Overrides Function Visit(e As DbRelationshipNavigationExpression) As Boolean
        Return VisitExpression(e.NavigationSource)
    End Function

    Public Overrides Function Visit(e As DbScanExpression) As Boolean
        Return False
    End Function

    Public Overrides Function Visit(e As DbSkipExpression) As Boolean
        ' The children are still walked so their own visits run, but their results are discarded:
        ' a skip makes the answer True whatever lies beneath it.
        VisitBinding(e.Input)
        VisitSortClauses(e.SortOrder)
        VisitExpression(e.Count)
        Return True
    End Function

    Public Overrides Function Visit(e As DbSortExpression) As Boolean
        Dim flag As Boolean = VisitBinding(e.Input)
        Dim flag2 As Boolean = VisitSortClauses(e.SortOrder)
        Return flag Or flag2
    End Function

    Public Overrides Function Visit(e As DbTreatExpression) As Boolean
        Return VisitUnary(e)
    End Function

    Public Overrides Function Visit(e As DbUnionAllExpression) As Boolean
        Return VisitBinary(e)
    End Function

    Public Overrides Function Visit(e As DbVariableReferenceExpression) As Boolean
        Return False
    End Function

    ''' <summary>
    ''' Lets VisitAll accept any of the per-element visit methods through AddressOf.
    ''' </summary>
    Private Delegate Function ElementPredicate(Of T0)(p0 As T0) As Boolean

End Class

''' <summary>
''' Forwards XML node reports to ScriptHost.
''' </summary>
Public NotInheritable Class XmlNodeReporter

    ''' <summary>
    ''' Resolved through StringResolver once, when the class is first initialized.
    ''' </summary>
    Private Shared ReportText As String = StringResolver.Lookup(-2108148572)

    Friend Shared Sub ReportXmlNode(node As XmlNode, prefixes As List(Of PrefixNode), nodes As List(Of TreeNode))
        ' An upper bound of 2 gives three slots, indexes 0 to 2.
        Dim args As Object() = New Object(2) {}
        args(0) = node
        args(1) = prefixes
        args(2) = nodes
        ' The argument order in the array is node, prefixes, nodes, and it travels with a fixed
        ' name string and the value returned by ScriptHost.onk().
        ScriptHost.onm().csh(ScriptHost.onk(), "$D*ZQT:VU`", args)
    End Sub

End Class
