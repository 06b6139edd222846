' Maps rows of the dbo.Error table for LINQ to SQL; each row holds one logged error with its
' details, message, date, optional company id and user name. Each property setter compares the new
' value with the stored one. Only when they differ does it raise PropertyChanging before the
' assignment and PropertyChanged after it. The DataContext listens to these events to track
' changed entities, so the order matters: the changing event must fire while the old value is
' still in place.
Imports System
Imports System.ComponentModel
Imports System.Data
Imports System.Data.Linq
Imports System.Data.Linq.Mapping
Imports System.Linq.Expressions

<Global.System.Data.Linq.Mapping.TableAttribute(Name:="dbo.Error")>  _
Public Class [Error]
    Implements System.ComponentModel.INotifyPropertyChanging, System.ComponentModel.INotifyPropertyChanged

    ''' <summary>
    ''' A single shared instance with an empty property name serves every PropertyChanging event,
    ''' because the name is not passed.
    ''' </summary>
    Private Shared emptyChangingEventArgs As PropertyChangingEventArgs = New PropertyChangingEventArgs(String.Empty)

    Private _ID As Integer

    Private _Details As String

    Private _Message As String

    Private _ErrorDate As System.Nullable(Of Date)

    Private _CompanyID As System.Nullable(Of Long)

    Private _Username As String

    Public Sub New()
        MyBase.New
    End Sub

    ''' <summary>
    ''' The database generates the identity value; AutoSync.OnInsert copies it back into _ID after
    ''' SubmitChanges inserts the row, so it is 0 before then.
    ''' </summary>
    <Global.System.Data.Linq.Mapping.ColumnAttribute(Storage:="_ID", AutoSync:=AutoSync.OnInsert, DbType:="Int NOT NULL IDENTITY", IsPrimaryKey:=true, IsDbGenerated:=true)>  _
    Public Property ID() As Integer
        Get
            Return Me._ID
        End Get
        Set
            If ((Me._ID = value)  _
                        = false) Then
                Me.SendPropertyChanging
                Me._ID = value
                Me.SendPropertyChanged("ID")
            End If
        End Set
    End Property

    ''' <summary>
    ''' UpdateCheck.Never keeps this NText column out of the optimistic concurrency check, since SQL
    ''' Server cannot compare ntext values with =.
    ''' </summary>
    <Global.System.Data.Linq.Mapping.ColumnAttribute(Storage:="_Details", DbType:="NText", UpdateCheck:=UpdateCheck.Never)>  _
    Public Property Details() As String
        Get
            Return Me._Details
        End Get
        Set
            ' String.Equals treats Nothing and "" as different, so replacing Nothing with an empty
            ' string still raises both events.
            If (String.Equals(Me._Details, value) = false) Then
                Me.SendPropertyChanging
                Me._Details = value
                Me.SendPropertyChanged("Details")
            End If
        End Set
    End Property

    <Global.System.Data.Linq.Mapping.ColumnAttribute(Storage:="_Message", DbType:="NText", UpdateCheck:=UpdateCheck.Never)>  _
    Public Property Message() As String
        Get
            Return Me._Message
        End Get
        Set
            If (String.Equals(Me._Message, value) = false) Then
                Me.SendPropertyChanging
                Me._Message = value
                Me.SendPropertyChanged("Message")
            End If
        End Set
    End Property

    <Global.System.Data.Linq.Mapping.ColumnAttribute(Storage:="_ErrorDate", DbType:="DateTime")>  _
    Public Property ErrorDate() As System.Nullable(Of Date)
        Get
            Return Me._ErrorDate
        End Get
        Set
            ' Nullable Equals counts two empty values as equal and an empty value as unequal to
            ' any date.
            If (Me._ErrorDate.Equals(value) = false) Then
                Me.SendPropertyChanging
                Me._ErrorDate = value
                Me.SendPropertyChanged("ErrorDate")
            End If
        End Set
    End Property

    <Global.System.Data.Linq.Mapping.ColumnAttribute(Storage:="_CompanyID", DbType:="BigInt")>  _
    Public Property CompanyID() As System.Nullable(Of Long)
        Get
            Return Me._CompanyID
        End Get
        Set
            If (Me._CompanyID.Equals(value) = false) Then
                Me.SendPropertyChanging
                Me._CompanyID = value
                Me.SendPropertyChanged("CompanyID")
            End If
        End Set
    End Property

    <Global.System.Data.Linq.Mapping.ColumnAttribute(Storage:="_Username", DbType:="NVarChar(250)")>  _
    Public Property Username() As String
        Get
            Return Me._Username
        End Get
        Set
            If (String.Equals(Me._Username, value) = false) Then
                Me.SendPropertyChanging
                Me._Username = value
                Me.SendPropertyChanged("Username")
            End If
        End Set
    End Property

    Public Event PropertyChanging As PropertyChangingEventHandler Implements System.ComponentModel.INotifyPropertyChanging.PropertyChanging

    Public Event PropertyChanged As PropertyChangedEventHandler Implements System.ComponentModel.INotifyPropertyChanged.PropertyChanged

    Protected Overridable Sub SendPropertyChanging()
        ' Raised only when a handler is attached; with no handler the setter just assigns.
        If ((Me.PropertyChangingEvent) IsNot Nothing) Then
            RaiseEvent PropertyChanging(Me, emptyChangingEventArgs)
        End If
    End Sub

    Protected Overridable Sub SendPropertyChanged(ByVal propertyName As [String])
        If ((Me.PropertyChangedEvent) IsNot Nothing) Then
            RaiseEvent PropertyChanged(Me, New PropertyChangedEventArgs(propertyName))
        End If
    End Sub
End Class
