''' <summary>
''' Holds the outcome of a set of connectivity checks as one InternetConnectionCheckOptions flag
''' value, alongside a separate structure of per-check timestamps. The constructor takes the
''' starting flags, and each Boolean property reads or changes one flag in that shared value.
''' IsAnySiteReachable tests several flags in a single call. The flag properties never touch the
''' timestamps in DateTimes, so callers set and reset those on their own; et returns every timestamp
''' to Date.MinValue.
''' </summary>
Public Structure InternetConnectionCheckDateTimeStamps
    Public WebGoogle As Date
    Public WebGoogleUK As Date
    Public Web As Date
    Public WebZenbetra As Date
    Public ZenbetraAPI As Date
    Public PingGoogleDNS_A As Date
    Public PingGoogleDNS_B As Date

    ''' <summary>
    ''' Date.MinValue is also the default for a Date, so this restores the state of a freshly
    ''' created structure. Because et is a Sub on a structure, it changes the instance it is called
    ''' on, and calling it through the DateTimes field resets the stored value in place.
    ''' </summary>
    Public Sub et()
        WebGoogle = Date.MinValue
        WebGoogleUK = Date.MinValue
        Web = Date.MinValue
        WebZenbetra = Date.MinValue
        PingGoogleDNS_A = Date.MinValue
        PingGoogleDNS_B = Date.MinValue
        ZenbetraAPI = Date.MinValue
    End Sub
End Structure

Public Class InternetConnectionResults
    ''' <summary>
    ''' This is a field rather than a property, so its members can be assigned and et called on it
    ''' directly without working on a copy.
    ''' </summary>
    Public DateTimes As New InternetConnectionCheckDateTimeStamps
    ''' <summary>
    ''' Every Boolean property below reads this value, and each setter rewrites it.
    ''' </summary>
    Dim _canConnectResults As InternetConnectionCheckOptions

    Public Sub New(ByVal results As InternetConnectionCheckOptions)
        _canConnectResults = results
    End Sub

    ''' <summary>
    ''' ANDs the stored flags with the requested mask and reports whether any bit remains. For
    ''' example, stored WebGoogle Or PingGoogleA, checked against PingGoogleA Or PingGoogleB, keeps
    ''' PingGoogleA, so the result is True. An empty mask always gives False.
    ''' </summary>
    Public Function IsAnySiteReachable(ByVal sitesToCheck As InternetConnectionCheckOptions) As Boolean
        Return (CInt(_canConnectResults) And CInt(sitesToCheck)) > 0
    End Function

    Public Property WebGoogle As Boolean
        Get
            Return _canConnectResults.HasFlag(InternetConnectionCheckOptions.WebGoogle)
        End Get

        Set(value As Boolean)
            ' Or sets only this flag and And Not clears only this flag, so the results of the
            ' other checks stay intact. Assigning the same value twice leaves the state unchanged.
            If value Then
                _canConnectResults = _canConnectResults Or InternetConnectionCheckOptions.WebGoogle
            Else
                _canConnectResults = _canConnectResults And Not InternetConnectionCheckOptions.WebGoogle
            End If
        End Set
    End Property

    Public Property WebGoogleUK As Boolean
        Get
            Return _canConnectResults.HasFlag(InternetConnectionCheckOptions.WebGoogleUK)
        End Get

        Set(value As Boolean)
            If value Then
                _canConnectResults = _canConnectResults Or InternetConnectionCheckOptions.WebGoogleUK
            Else
                _canConnectResults = _canConnectResults And Not InternetConnectionCheckOptions.WebGoogleUK
            End If
        End Set
    End Property

    Public Property WebZenbetra As Boolean
        Get
            Return _canConnectResults.HasFlag(InternetConnectionCheckOptions.WebZenbetra)
        End Get

        Set(value As Boolean)
            If value Then
                _canConnectResults = _canConnectResults Or InternetConnectionCheckOptions.WebZenbetra
            Else
                _canConnectResults = _canConnectResults And Not InternetConnectionCheckOptions.WebZenbetra
            End If
        End Set
    End Property

    Public Property PingGoogleA As Boolean
        Get
            Return _canConnectResults.HasFlag(InternetConnectionCheckOptions.PingGoogleA)
        End Get

        Set(value As Boolean)
            If value Then
                _canConnectResults = _canConnectResults Or InternetConnectionCheckOptions.PingGoogleA
            Else
                _canConnectResults = _canConnectResults And Not InternetConnectionCheckOptions.PingGoogleA
            End If
        End Set
    End Property

    Public Property PingGoogleB As Boolean
        Get
            Return _canConnectResults.HasFlag(InternetConnectionCheckOptions.PingGoogleB)
        End Get

        Set(value As Boolean)
            If value Then
                _canConnectResults = _canConnectResults Or InternetConnectionCheckOptions.PingGoogleB
            Else
                _canConnectResults = _canConnectResults And Not InternetConnectionCheckOptions.PingGoogleB
            End If
        End Set
    End Property

    ''' <summary>
    ''' This follows the same set and clear pattern as the properties above, applied to the
    ''' ZenbetraAPI flag.
    ''' </summary>
    Public Property ZenbetraAPI As Boolean
        Get
            Return _canConnectResults.HasFlag(InternetConnectionCheckOptions.ZenbetraAPI)
        End Get

        Set(value As Boolean)
            If value Then
                _canConnectResults = _canConnectResults Or InternetConnectionCheckOptions.ZenbetraAPI
            Else
                _canConnectResults = _canConnectResults And Not InternetConnectionCheckOptions.ZenbetraAPI
            End If
        End Set
    End Property

End Class
