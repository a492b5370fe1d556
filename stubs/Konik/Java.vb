' Stand-in for the Java types that src/frmZugferd.vb names (it was built against a Java library
' converted to .NET). Only the members that the form and this stand-in call are here.
Namespace java.math
    Public Class BigDecimal
        Friend ReadOnly value As Decimal

        Public Sub New(value As Double)
            Me.value = CDec(value)
        End Sub
    End Class
End Namespace

Namespace java.io
    ''' <summary>What InputStream and OutputStream share: the wrapped System.IO stream and close().</summary>
    Public MustInherit Class Closeable
        Friend stream As System.IO.Stream

        Public Sub close()
            stream.Close()
        End Sub
    End Class

    Public MustInherit Class InputStream
        Inherits Closeable
    End Class

    Public MustInherit Class OutputStream
        Inherits Closeable
    End Class

    Public Class FileInputStream
        Inherits InputStream

        Public Sub New(name As String)
            stream = New System.IO.FileStream(name, System.IO.FileMode.Open, System.IO.FileAccess.Read)
        End Sub
    End Class

    Public Class FileOutputStream
        Inherits OutputStream

        Public Sub New(name As String)
            stream = New System.IO.FileStream(name, System.IO.FileMode.Create, System.IO.FileAccess.Write)
        End Sub
    End Class
End Namespace

Namespace java.util
    Public Class [Set]
        Friend ReadOnly items As New List(Of Object)

        Public Function size() As Integer
            Return items.Count
        End Function

        Public Function toArray() As Object()
            Return items.ToArray()
        End Function
    End Class
End Namespace

Namespace javax.validation
    Public Class ConstraintViolation
        Private ReadOnly propertyPath, message As String

        Friend Sub New(propertyPath As String, message As String)
            Me.propertyPath = propertyPath
            Me.message = message
        End Sub

        ''' <summary>The dotted path of the value, for example header.invoiceNumber.</summary>
        Public Function getPropertyPath() As String
            Return propertyPath
        End Function

        Public Function getMessage() As String
            Return message
        End Function
    End Class
End Namespace
