' Stand-in for the maker's data library (DocuPro; here the Prism-shaped event aggregator it uses), written for this project.
Imports System.Reflection
Imports System.Threading

Namespace Prism.Events

    ''' <summary>
    ''' An event carrying a TPayload. Subscribers are called in subscription order, on the thread
    ''' their ThreadOption asks for, and only when their filter (if any) accepts the payload.
    ''' Without keepSubscriberReferenceAlive the subscriber's target is held weakly, so a collected
    ''' subscriber is dropped instead of being kept alive by the event.
    ''' </summary>
    Public Class PubSubEvent(Of TPayload)
        Inherits EventBase

        Private ReadOnly _subscriptions As New List(Of Subscription)

        ''' <summary>Subscribes on the publisher's thread, holding the subscriber weakly.</summary>
        Public Sub Subscribe(action As Action(Of TPayload))
            Subscribe(action, ThreadOption.PublisherThread, False, Nothing)
        End Sub

        ''' <summary>
        ''' Subscribes with the given thread option, reference strength and filter (Nothing: every
        ''' payload). UIThread needs a SynchronizationContext on the aggregator.
        ''' </summary>
        Public Sub Subscribe(action As Action(Of TPayload), threadOption As ThreadOption, keepSubscriberReferenceAlive As Boolean, filter As Predicate(Of TPayload))
            If action Is Nothing Then Throw New ArgumentNullException(NameOf(action))
            If threadOption = ThreadOption.UIThread AndAlso Me.SynchronizationContext Is Nothing Then
                Throw New InvalidOperationException("ThreadOption.UIThread needs a UI SynchronizationContext; create the EventAggregator (or call AppEvents.Initialize) on the UI thread.")
            End If

            Dim item As New Subscription(New DelegateHolder(action, keepSubscriberReferenceAlive),
                                         If(filter Is Nothing, Nothing, New DelegateHolder(filter, keepSubscriberReferenceAlive)),
                                         threadOption)
            SyncLock _subscriptions
                _subscriptions.Add(item)
            End SyncLock
        End Sub

        ''' <summary>Removes the first subscription made with this delegate (same target and method).</summary>
        Public Sub Unsubscribe(subscriber As Action(Of TPayload))
            If subscriber Is Nothing Then Return
            SyncLock _subscriptions
                For i As Integer = 0 To _subscriptions.Count - 1
                    If _subscriptions(i).Action.Matches(subscriber) Then
                        _subscriptions.RemoveAt(i)
                        Return
                    End If
                Next
            End SyncLock
        End Sub

        ''' <summary>
        ''' Calls every live subscriber whose filter accepts payload. Filters run on the publisher's
        ''' thread; the subscriber then runs on the thread its ThreadOption asks for.
        ''' </summary>
        Public Sub Publish(payload As TPayload)
            Dim toCall As New List(Of Tuple(Of Action(Of TPayload), Predicate(Of TPayload), ThreadOption))

            SyncLock _subscriptions
                For i As Integer = _subscriptions.Count - 1 To 0 Step -1
                    Dim item = _subscriptions(i)
                    Dim action = CType(item.Action.GetDelegate(), Action(Of TPayload))
                    Dim filter As Predicate(Of TPayload) = Nothing
                    If item.Filter IsNot Nothing Then filter = CType(item.Filter.GetDelegate(), Predicate(Of TPayload))

                    If action Is Nothing OrElse (item.Filter IsNot Nothing AndAlso filter Is Nothing) Then
                        ' The weakly held subscriber (or its filter) has been collected.
                        _subscriptions.RemoveAt(i)
                    Else
                        toCall.Insert(0, Tuple.Create(action, filter, item.ThreadOption))
                    End If
                Next
            End SyncLock

            Dim context = Me.SynchronizationContext
            For Each entry In toCall
                If entry.Item2 IsNot Nothing AndAlso Not entry.Item2(payload) Then Continue For

                Dim callback = entry.Item1
                Select Case entry.Item3
                    Case ThreadOption.UIThread
                        If context Is Nothing Then Throw New InvalidOperationException("ThreadOption.UIThread subscriber, but the aggregator has no UI SynchronizationContext.")
                        context.Post(Sub(state) callback(CType(state, TPayload)), payload)
                    Case ThreadOption.BackgroundThread
                        ThreadPool.QueueUserWorkItem(Sub(state) callback(CType(state, TPayload)), payload)
                    Case Else
                        callback(payload)
                End Select
            Next
        End Sub

        Private Class Subscription
            Public Sub New(action As DelegateHolder, filter As DelegateHolder, threadOption As ThreadOption)
                Me.Action = action
                Me.Filter = filter
                Me.ThreadOption = threadOption
            End Sub

            Public ReadOnly Property Action As DelegateHolder
            Public ReadOnly Property Filter As DelegateHolder
            Public ReadOnly Property ThreadOption As ThreadOption
        End Class

        ''' <summary>Holds a delegate strongly, or its target weakly (static methods are always held).</summary>
        Private Class DelegateHolder
            Private ReadOnly _strong As [Delegate]
            Private ReadOnly _weakTarget As WeakReference
            Private ReadOnly _method As MethodInfo
            Private ReadOnly _delegateType As Type

            Public Sub New(target As [Delegate], keepAlive As Boolean)
                _method = target.Method
                _delegateType = target.GetType()
                If keepAlive OrElse target.Target Is Nothing Then
                    _strong = target
                Else
                    _weakTarget = New WeakReference(target.Target)
                End If
            End Sub

            ''' <summary>The delegate, or Nothing when a weakly held target has been collected.</summary>
            Public Function GetDelegate() As [Delegate]
                If _strong IsNot Nothing Then Return _strong
                Dim target = _weakTarget.Target
                If target Is Nothing Then Return Nothing
                Return [Delegate].CreateDelegate(_delegateType, target, _method)
            End Function

            Public Function Matches(other As [Delegate]) As Boolean
                If other Is Nothing Then Return False
                If _strong IsNot Nothing Then
                    Return Object.ReferenceEquals(_strong.Target, other.Target) AndAlso _strong.Method.Equals(other.Method)
                End If
                Return Object.ReferenceEquals(_weakTarget.Target, other.Target) AndAlso _method.Equals(other.Method)
            End Function
        End Class

    End Class

End Namespace
