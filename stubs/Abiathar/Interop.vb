' This project's stand-in for the Abiathar level editor (which can't be had): the settings classes
' that Tharify's configs and ADEPS compounds are written and read with.

Namespace Interop
    <AttributeUsage(AttributeTargets.Class)>
    Public Class FleexConfHostAttribute
        Inherits Attribute
    End Class

    ' Save leaves out the field when its value equals Value.
    <AttributeUsage(AttributeTargets.Field)>
    Public Class FleexConfSaveIfNotEqAttribute
        Inherits Attribute
        Public ReadOnly Value As Object

        Public Sub New(Value As Object)
            Me.Value = Value
        End Sub
    End Class

    ' One line per public field: Name=Value, or for a nested FleexConfig its name, its own fields
    ' and a closing "}". Fields that are Nothing are not written.
    Public Class FleexConfig
        Public Sub Save(Path As String)
            Using Writer As New StreamWriter(Path)
                Save(Writer)
            End Using
        End Sub

        Public Sub Load(Path As String)
            Using Reader As New StreamReader(Path)
                Load(Reader)
            End Using
        End Sub

        Public Sub Save(Writer As StreamWriter)
            For Each Field In [GetType]().GetFields()
                Dim Value = Field.GetValue(Me)
                Dim Skip = Field.GetCustomAttributes(GetType(FleexConfSaveIfNotEqAttribute), True)
                If Value Is Nothing OrElse (Skip.Length > 0 AndAlso Equals(Skip(0).Value, Value)) Then Continue For
                If TypeOf Value Is FleexConfig Then
                    Writer.WriteLine(Field.Name)
                    DirectCast(Value, FleexConfig).Save(Writer)
                    Writer.WriteLine("}")
                Else
                    Writer.WriteLine(Field.Name & "=" & Convert.ToString(Value, Globalization.CultureInfo.InvariantCulture))
                End If
            Next
        End Sub

        ' Reads up to the "}" that closes this object, or to the end of the input.
        Public Sub Load(Reader As StreamReader)
            Dim Line = Reader.ReadLine()
            Do Until Line Is Nothing OrElse Line = "}"
                Dim Split = Line.IndexOf("="c)
                If Split < 0 Then
                    Dim Field = [GetType]().GetField(Line)
                    Dim Child = DirectCast(Activator.CreateInstance(Field.FieldType), FleexConfig)
                    Child.Load(Reader)
                    Field.SetValue(Me, Child)
                Else
                    Dim Field = [GetType]().GetField(Line.Substring(0, Split))
                    Field.SetValue(Me, Convert.ChangeType(Line.Substring(Split + 1), Field.FieldType, Globalization.CultureInfo.InvariantCulture))
                End If
                Line = Reader.ReadLine()
            Loop
        End Sub
    End Class
End Namespace
