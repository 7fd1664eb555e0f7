' Stand-in for WMI (System.Management) off Windows, where Mono's System.Management throws NotImplementedException.
' It answers from the device table in the file that the environment variable WMI_TABLE names: one object a line,
' tab-separated: the class, then Name=Value fields, the first of them the object's key (its path is Class.Name='Value'),
' and Related=<path> fields naming the objects that it is associated with. Names match without regard to case.
Namespace System.Management

    Public Class ManagementObject
        Private ClassName As String
        Private Fields As New List(Of String())

        Private Sub New()
        End Sub

        Public Sub New(path As String)
            Dim found As ManagementObject = Table().Find(Function(o) o.Path.Equals(path, StringComparison.OrdinalIgnoreCase))
            If found Is Nothing Then Throw New ArgumentException(path & " names no object")
            ClassName = found.ClassName
            Fields = found.Fields
        End Sub

        Private ReadOnly Property Path As String
            Get
                Return ClassName & "." & Fields(0)(0) & "='" & Fields(0)(1) & "'"
            End Get
        End Property

        Default Public ReadOnly Property Item(propertyName As String) As Object
            Get
                Dim field As String() = Fields.Find(Function(f) f(0).Equals(propertyName, StringComparison.OrdinalIgnoreCase))
                ' An unknown property throws ArgumentException here, while System.Management
                ' throws ManagementException.
                If field Is Nothing Then Throw New ArgumentException(propertyName & " is not a property of " & Path)
                ' Values come back as the strings written in the table, while System.Management
                ' gives typed values, such as UInt32 or Boolean, for properties that are not
                ' strings.
                Return field(1)
            End Get
        End Property

        Private Function Names(other As ManagementObject) As Boolean
            Return Fields.Exists(Function(f) f(0).Equals("Related", StringComparison.OrdinalIgnoreCase) AndAlso f(1).Equals(other.Path, StringComparison.OrdinalIgnoreCase))
        End Function

        Public Function GetRelated(relatedClass As String) As ManagementObjectCollection
            Return New ManagementObjectCollection(OfClass(relatedClass).FindAll(Function(o) Names(o) OrElse o.Names(Me)))
        End Function

        Friend Shared Function OfClass(className As String) As List(Of ManagementObject)
            Return Table().FindAll(Function(o) o.ClassName.Equals(className, StringComparison.OrdinalIgnoreCase))
        End Function

        Private Shared Function Table() As List(Of ManagementObject)
            Dim objects As New List(Of ManagementObject)
            For Each line As String In IO.File.ReadAllLines(Environment.GetEnvironmentVariable("WMI_TABLE"))
                If line.Trim() = "" Then Continue For
                Dim parts As String() = line.Split(ControlChars.Tab)
                Dim o As New ManagementObject With {.ClassName = parts(0)}
                For Each part As String In parts.Skip(1)
                    o.Fields.Add(part.Split(New Char() {"="c}, 2))
                Next
                objects.Add(o)
            Next
            Return objects
        End Function
    End Class

    Public Class ManagementObjectCollection
        Inherits ObjectModel.ReadOnlyCollection(Of ManagementObject)

        Friend Sub New(objects As List(Of ManagementObject))
            MyBase.New(objects)
        End Sub
    End Class

    Public Class ManagementClass
        Private ReadOnly ClassName As String

        Public Sub New(className As String)
            Me.ClassName = className
        End Sub

        Public Function GetInstances() As ManagementObjectCollection
            Return New ManagementObjectCollection(ManagementObject.OfClass(ClassName))
        End Function
    End Class

    Public Class ManagementObjectSearcher
        Private ReadOnly ClassName As String

        ' The query is "Select * from <class>".
        Public Sub New(query As String)
            ' Everything after the last " from " is taken as the class name, so a WHERE clause
            ' makes it match no class and returns an empty collection, while WMI would filter the
            ' instances.
            ClassName = query.Substring(query.ToLower().LastIndexOf(" from ") + 6).Trim()
        End Sub

        Public Function [Get]() As ManagementObjectCollection
            Return New ManagementObjectCollection(ManagementObject.OfClass(ClassName))
        End Function
    End Class

End Namespace
