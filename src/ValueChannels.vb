''' <summary>
''' Declares channel interfaces in which a provider returns a value holder that can be checked, read
''' and cleared. The generic variants shadow those members with typed ones.
''' </summary>
Friend Interface IRefreshable
    Sub Refresh()
End Interface

Friend Interface IChannelProvider
    Function GetChannel() As IValueHolder
End Interface

Friend Interface IValueHolder
    Function IsValid() As Boolean
    Function Value() As Object
    Sub Clear()
End Interface

Friend Interface IChannelProvider2(Of T0)
    Inherits IChannelProvider

    Shadows Function GetChannel() As ITypedHolder(Of T0)
End Interface

Friend Interface ITypedHolder(Of T0)
    Inherits IRefreshable, IValueHolder

    Shadows Function Value() As T0
End Interface
