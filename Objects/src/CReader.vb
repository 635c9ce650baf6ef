Option Strict On
Option Explicit On

Imports System.Runtime.Serialization

<Serializable()> _
Partial Public Class CReader
    Inherits CObject
    Implements ISerializable
    'If a property depends on more than one member then you MUST have a SyncToDatabase event for each member
    'Otherwise those caching SortedList may be out of date if the member in BOTH dependent members are
    'changed before the object is synced to the database.  Members with mutliple properties depending on them
    'should use a different object variable to update the DB e.g. Me.Name = Me.ReaderName

    Public Const TableName As String = "readers"
    'constants
    Protected Const DefaultName As String = "Reader"
    Protected Const DefaultDescription As String = "<No description>"
    Public Const ComputerAddress As Integer = 255

    'member variables
    'Thread Safe Vars
    'This should really be in the diagnostic receiver
    'This should really be in the diagnostic receiver
    'This needs to be put into it's own class and for it to fire it's own events
    'because the actual state of door1 is different to what's reported by the controller
    'i.e. forced open will only be reported once when entering door forced state

    ''' <summary>
    ''' These fields are not WithEvents, so no Handles procedure can react to changes in them.
    ''' </summary>
    Protected _DoorHasBeenForced As CThreadSafeBoolean
    Protected _DoorHasBeenLeftOpen As CThreadSafeBoolean
    ''' <summary>
    ''' Forced-open and left-open timing each have their own start time and duration, so tracking
    ''' one condition never overwrites the timing of the other.
    ''' </summary>
    Protected _DoorForcedOpenStartTime As CThreadSafeDate
    Protected _DoorForcedOpenDuration As CThreadSafeTimeSpan
    Protected _DoorLeftOpenStartTime As CThreadSafeDate
    Protected _DoorLeftOpenDuration As CThreadSafeTimeSpan

    'None thread-safe vars
    ''' <summary>
    ''' The automailcaller doesn't like receiving a "no information" / new TIMEOUT
    ''' message and responding saying "Well, what's going on down there then?".  In that
    ''' situation we want it to process as normal. So, if the timeout length is changed by
    ''' software then don't use it. So, when Init program or Set Timeout method is called
    ''' this variable is set to FALSE. The Reader object checks it's state and requests
    ''' the controller timeout if the variable is FALSE.
    ''' </summary>
    ''' <remarks></remarks>
    Protected _UseOfflineTimer As CThreadSafeBoolean

    'Events
End Class
