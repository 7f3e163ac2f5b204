' Reads a fixed set of policy attributes from one directory object in the constructor and exposes
' some of them as typed values. Every getter reads the stored property collection, so no further
' directory calls are made. Interval values pass through Val before becoming TimeSpans.
Imports System.DirectoryServices

Public Class DomainPasswordPolicy


    Public Sub New(ByVal domainRoot As DirectoryEntry)
        Dim properties() As String = {DirectoryAttributeNames.MaxPwdAge, DirectoryAttributeNames.MinPwdAge, DirectoryAttributeNames.MinPwdLength, DirectoryAttributeNames.PwdHistoryLength, _
            DirectoryAttributeNames.LockoutDuration, DirectoryAttributeNames.LockoutObservationWindow, DirectoryAttributeNames.LockoutThreshold, DirectoryAttributeNames.PwdProperties}


        ' Base scope searches only domainRoot itself, so a null result means that entry failed the
        ' filter and construction throws instead of leaving the collection unset.
        Dim ds As New DirectorySearcher(domainRoot, DirectoryAttributeNames.ObjectFilter, properties, SearchScope.Base)
        Dim rs As SearchResult = ds.FindOne
        If rs Is Nothing Then
            Throw New ArgumentException(DirectoryAttributeNames.NotADomain)
        End If

        mDomainPropertyCollection = rs.Properties

    End Sub

    Private mDomainPropertyCollection As ResultPropertyCollection

    ''' <summary>
    ''' Casts the raw value to Long and drops its sign, e.g. -36000000000 becomes 36000000000.
    ''' </summary>
    Private Function Val(ByVal obj As Object) As Long

        Return Math.Abs(DirectCast(obj, Long))

    End Function

    Public ReadOnly Property MaxPasswordAge() As TimeSpan
        Get
            Dim attrName As String = DirectoryAttributeNames.MaxPwdAge
            If mDomainPropertyCollection.Contains(attrName) Then
                Dim ticks As Long = Val(mDomainPropertyCollection(attrName)(0))
                ' Zero or a missing attribute yields TimeSpan.MaxValue; otherwise 36000000000
                ' ticks of 100 ns give one hour.
                If ticks > 0 Then
                    Return TimeSpan.FromTicks(ticks)
                End If
            End If
            Return TimeSpan.MaxValue
        End Get
    End Property
    Public ReadOnly Property LockoutDuration() As TimeSpan
        Get
            Dim attrName As String = DirectoryAttributeNames.LockoutDuration
            If mDomainPropertyCollection.Contains(attrName) Then
                Dim ticks As Long = Val(mDomainPropertyCollection(attrName)(0))
                If ticks > 0 Then
                    Return TimeSpan.FromTicks(ticks)
                End If
            End If
            Return TimeSpan.MaxValue
        End Get
    End Property


    Public ReadOnly Property PasswordFlags() As PasswordProperties
        Get
            Dim attrName As String = DirectoryAttributeNames.PwdProperties
            ' Unlike the TimeSpan getters, this has no Contains check and casts the first value
            ' straight to the enum.
            Return DirectCast(mDomainPropertyCollection(attrName)(0), PasswordProperties)
        End Get
    End Property
End Class
