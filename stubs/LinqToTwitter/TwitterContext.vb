' Stand-in for LinqToTwitter's TwitterContext, TwitterQueryable, Status, StatusType, Entities and
' MediaEntity (not the library itself): only what CTwitter calls. UpdateStatus posts a status; the
' Status query turns its Where clause (type, count, screen name, StatusID > id, include entities
' and retweets) into a home-timeline request, copies those query values into each status as the
' library does, and returns what the query asks for, in its Order By order.
Imports Newtonsoft.Json.Linq

Public Enum StatusType
    Home
End Enum

Public Class MediaEntity
    Public Property Type As String
    Public Property MediaUrl As String
End Class

''' <summary>
''' The library's uploaded-media type. CTwitter names no member of it, but its loop variable Media
''' binds as a new local only because this type, not the namespace System.Media, answers the name.
''' </summary>
Public Class Media
End Class

Public Class Entities
    Public Property MediaEntities As New List(Of MediaEntity)
End Class

Public Class Status
    Public Property Type As StatusType
    Public Property Count As Integer
    Public Property ScreenName As String
    Public Property StatusID As ULong
    Public Property IncludeEntities As Boolean
    Public Property IncludeRetweets As Boolean
    Public Property CreatedAt As Date
    Public Property Text As String
    Public Property Entities As New Entities
End Class

Public Class TwitterContext

    Private Const C_API_URL As String = "https://api.twitter.com/1.1/statuses/"

    Private ReadOnly _Authorizer As PinAuthorizer

    Public Sub New(authorizer As PinAuthorizer)
        _Authorizer = authorizer
    End Sub

    Public ReadOnly Property Status As TwitterQueryable(Of Status)
        Get
            Return New TwitterQueryable(Of Status)(Me, Nothing)
        End Get
    End Property

    Public Function UpdateStatus(status As String) As Status
        Return ReadStatus(JObject.Parse(_Authorizer.Send("POST", C_API_URL & "update.json", New Dictionary(Of String, String) From {{"status", status}})), New Status)
    End Function

    ''' <summary>
    ''' Runs the query: the Where clause's values become the request, the answer's statuses carry
    ''' them, and the query itself (Where, Order By) then runs over those statuses.
    ''' </summary>
    Friend Function Execute(expression As Expression) As IQueryable
        Dim where As New WhereReader
        where.Visit(expression)
        Dim query As New Status
        For Each pair In where.Values
            Dim target = GetType(Status).GetProperty(pair.Key)
            target.SetValue(query, If(target.PropertyType.IsEnum, [Enum].ToObject(target.PropertyType, pair.Value), Convert.ChangeType(pair.Value, target.PropertyType)))
        Next
        If query.Type <> StatusType.Home Then Throw New NotSupportedException("Only the home timeline is served.")
        Dim fields As New Dictionary(Of String, String) From {{"include_entities", query.IncludeEntities.ToString.ToLower}, {"include_rts", query.IncludeRetweets.ToString.ToLower}}
        If where.Values.ContainsKey("Count") Then fields("count") = query.Count.ToString
        If where.Values.ContainsKey("ScreenName") Then fields("screen_name") = query.ScreenName
        If where.Values.ContainsKey("StatusID") Then fields("since_id") = query.StatusID.ToString
        Dim found As New List(Of Status)
        For Each item As JObject In JArray.Parse(_Authorizer.Send("GET", C_API_URL & "home_timeline.json", fields))
            found.Add(ReadStatus(item, New Status With {.Type = query.Type, .Count = query.Count, .ScreenName = query.ScreenName, .IncludeEntities = query.IncludeEntities, .IncludeRetweets = query.IncludeRetweets}))
        Next
        Return found.AsQueryable.Provider.CreateQuery(New SourceSwap(found.AsQueryable).Visit(expression))
    End Function

    Private Shared Function ReadStatus(item As JObject, status As Status) As Status
        status.StatusID = CULng(item("id"))
        status.Text = CStr(item("text"))
        status.CreatedAt = Date.ParseExact(CStr(item("created_at")), "ddd MMM dd HH:mm:ss +0000 yyyy", Globalization.CultureInfo.InvariantCulture, Globalization.DateTimeStyles.AssumeUniversal)
        If status.ScreenName Is Nothing Then status.ScreenName = CStr(item.SelectToken("user.screen_name"))
        For Each media As JObject In If(item.SelectToken("entities.media"), New JArray)
            status.Entities.MediaEntities.Add(New MediaEntity With {.Type = CStr(media("type")), .MediaUrl = CStr(media("media_url"))})
        Next
        Return status
    End Function

    ''' <summary>
    ''' Collects "member = value" and "member > value" conditions on the queried status; Visual
    ''' Basic writes a string comparison as CompareString(member, value) = 0.
    ''' </summary>
    Private Class WhereReader
        Inherits ExpressionVisitor

        Public ReadOnly Values As New Dictionary(Of String, Object)

        Protected Overrides Function VisitBinary(node As BinaryExpression) As Expression
            Dim name As String = MemberName(node.Left)
            If name Is Nothing OrElse Not {ExpressionType.Equal, ExpressionType.GreaterThan}.Contains(node.NodeType) Then Return MyBase.VisitBinary(node)
            Values(name) = Expression.Lambda(node.Right).Compile.DynamicInvoke
            Return node
        End Function

        Protected Overrides Function VisitMethodCall(node As MethodCallExpression) As Expression
            If node.Method.Name = "CompareString" AndAlso MemberName(node.Arguments(0)) IsNot Nothing Then
                Values(MemberName(node.Arguments(0))) = Expression.Lambda(node.Arguments(1)).Compile.DynamicInvoke
                Return node
            End If
            Return MyBase.VisitMethodCall(node)
        End Function

        Private Shared Function MemberName(node As Expression) As String
            While node.NodeType = ExpressionType.Convert
                node = CType(node, UnaryExpression).Operand
            End While
            Dim member = TryCast(node, MemberExpression)
            If member Is Nothing OrElse Not TypeOf member.Expression Is ParameterExpression Then Return Nothing
            Return member.Member.Name
        End Function

    End Class

    ''' <summary>
    ''' Puts the fetched statuses where the query's source stands.
    ''' </summary>
    Private Class SourceSwap
        Inherits ExpressionVisitor

        Private ReadOnly _Found As IQueryable

        Public Sub New(found As IQueryable)
            _Found = found
        End Sub

        Protected Overrides Function VisitConstant(node As ConstantExpression) As Expression
            If TypeOf node.Value Is IQueryable AndAlso Not node.Value Is _Found Then Return Expression.Constant(_Found)
            Return node
        End Function

    End Class

End Class

''' <summary>
''' A query over the context's statuses; it runs when it is enumerated.
''' </summary>
Public Class TwitterQueryable(Of T)
    Implements IOrderedQueryable(Of T), IQueryProvider

    Private ReadOnly _Context As TwitterContext
    Private ReadOnly _Expression As Expression

    Friend Sub New(context As TwitterContext, expression As Expression)
        _Context = context
        _Expression = If(expression, Expression.Constant(Me))
    End Sub

    Public ReadOnly Property ElementType As Type Implements IQueryable.ElementType
        Get
            Return GetType(T)
        End Get
    End Property

    Public ReadOnly Property Expression As Expression Implements IQueryable.Expression
        Get
            Return _Expression
        End Get
    End Property

    Public ReadOnly Property Provider As IQueryProvider Implements IQueryable.Provider
        Get
            Return Me
        End Get
    End Property

    Public Function GetEnumerator() As IEnumerator(Of T) Implements IEnumerable(Of T).GetEnumerator
        Return CType(_Context.Execute(_Expression), IEnumerable(Of T)).GetEnumerator
    End Function

    Private Function GetEnumerator1() As IEnumerator Implements IEnumerable.GetEnumerator
        Return GetEnumerator()
    End Function

    Public Function CreateQuery(Of TElement)(expression As Expression) As IQueryable(Of TElement) Implements IQueryProvider.CreateQuery
        Return New TwitterQueryable(Of TElement)(_Context, expression)
    End Function

    Public Function CreateQuery(expression As Expression) As IQueryable Implements IQueryProvider.CreateQuery
        Return CType(Activator.CreateInstance(GetType(TwitterQueryable(Of )).MakeGenericType(expression.Type.GetGenericArguments()(0)),
                                              Reflection.BindingFlags.NonPublic Or Reflection.BindingFlags.Instance, Nothing, {_Context, expression}, Nothing), IQueryable)
    End Function

    Public Function Execute(Of TResult)(expression As Expression) As TResult Implements IQueryProvider.Execute
        Return CType(Execute(expression), TResult)
    End Function

    Public Function Execute(expression As Expression) As Object Implements IQueryProvider.Execute
        Return _Context.Execute(expression)
    End Function

End Class
