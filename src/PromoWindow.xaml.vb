Imports System.Windows
Imports System.Windows.Controls

Partial Public Class PromoWindow
    Inherits Window

    Public Sub New()
        InitializeComponent()
        LoadPromoContent()
    End Sub

    Private Sub BtnClose_Click(sender As Object, e As RoutedEventArgs)
        If ChkDontShow.IsChecked = True Then
            ' The choice is not stored; the window just closes.
        End If
        Me.Close()
    End Sub

    ''' <summary>
    ''' Async Sub: every failure is caught inside. The method is started from the constructor on the
    ''' UI thread, so code after the Await resumes there and may touch PromoBrowser.
    ''' </summary>
    Private Async Sub LoadPromoContent()
        Try
            ' 1. Silence Script Errors (Classic Engine specific)
            Try
                ' We access the underlying ActiveX object to set Silent = True
                Dim fld = GetType(WebBrowser).GetField("_axIWebBrowser2", System.Reflection.BindingFlags.Instance Or System.Reflection.BindingFlags.NonPublic)
                ' Either reflection lookup can yield Nothing. The silencing step is then skipped
                ' and loading still goes on.
                If fld IsNot Nothing Then
                    Dim obj = fld.GetValue(PromoBrowser)
                    If obj IsNot Nothing Then
                        obj.GetType().InvokeMember("Silent", System.Reflection.BindingFlags.SetProperty, Nothing, obj, New Object() {True})
                    End If
                End If
            Catch
            End Try

            Using client As New System.Net.Http.HttpClient()
                Dim result As String = Await client.GetStringAsync("https://qcsuite.albevex.com/banner.html")

                ' The fixed file name means each load overwrites the previous copy.
                Dim tempFile As String = System.IO.Path.Combine(System.IO.Path.GetTempPath(), "albevex_promo_direct.html")

                ' Inject meta tag to force Edge (IE=edge) rendering; the mark of the web keeps the
                ' local copy in the Internet zone, where the remote page itself would run
                Dim directHtml As String = "<!DOCTYPE html>" & vbCrLf & "<!-- saved from url=(0014)about:internet -->" & vbCrLf & "<html><head><meta http-equiv='X-UA-Compatible' content='IE=edge'/></head><body style='margin:0;padding:0;overflow:hidden;'>" & result & "</body></html>"

                ' Loading the wrapped local copy rather than the remote page makes the injected
                ' meta tag and body style apply.
                System.IO.File.WriteAllText(tempFile, directHtml, System.Text.Encoding.UTF8)

                PromoBrowser.Navigate(New Uri(tempFile))
            End Using

        Catch ex As Exception
            ' Fallback
            PromoBrowser.Navigate(New Uri("https://qcsuite.albevex.com/banner.html"))
        End Try
    End Sub
End Class
