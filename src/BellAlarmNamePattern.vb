''' <summary>
''' Holds an alarm name and its pattern string as a read-only pair that only the constructor sets;
''' the parameterless constructor gives two empty strings.
''' </summary>
Public Class BellAlarmNamePattern
   

        Private strName As String
        
        Private strPattern As String


        Public Sub New()
            strName = ""
            strPattern = ""
        End Sub

        Public Sub New(ByVal Name As String, ByVal Pattern As String)
            strName = Name
            strPattern = Pattern
        End Sub


        Public ReadOnly Property Name() As String
            Get
                Return strName
            End Get

        End Property

        Public ReadOnly Property Pattern() As String
            Get
                Return strPattern
            End Get

        End Property

    End Class
