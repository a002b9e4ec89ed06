Imports System.IO

Partial Public Class Form1
    Inherits System.Windows.Forms.Form
#Region " Map Stuff "

    ''' <summary>
    ''' Reads file FN line by line into Map(x, y, MI), one line per row y from 0 through MY and one
    ''' cell per x from 0 through MX. A cell that starts with ? or ! runs up to the next @, and the
    ''' @ itself is skipped, so the line "a?12@b" fills the cells "a", "?12" and "b". Any other
    ''' character fills one cell.
    ''' </summary>
    Private Sub LoadMap(ByVal FN As String, ByVal MI As Integer)
        Dim sr As New StreamReader(FN)
        Dim Pos1, Pos2 As Integer
        Dim ch As Char
        Dim x, y As Integer
        Dim st As String

        Do
            'get Line
            st = sr.ReadLine

            Do
                ch = st.Chars(Pos1)
                If ch = "?"c OrElse ch = "!"c Then
                    'This CHar is a substitute
                    'first see where
                    Pos2 = st.IndexOf("@"c, Pos1)
                    Pos2 -= Pos1
                    Map(x, y, MI) = st.Substring(Pos1, Pos2)
                    x += 1
                    Pos1 += 1 + Pos2
                Else
                    Map(x, y, MI) = st.Substring(Pos1, 1)
                    x += 1
                    Pos1 += 1
                End If
            Loop While x <= MX

            x = 0
            Pos1 = 0

            y += 1
        Loop While y <= MY

        sr.Close()

    End Sub
#End Region  ' Map Stuff
End Class
