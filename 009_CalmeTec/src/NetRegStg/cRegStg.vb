' Reads and writes values under HKEY_LOCAL_MACHINE\SoftWare\<Company>\<Product>, optionally with a
' further SubKey. Each method opens that chain of keys in nested Using blocks, so every handle is
' closed on exit, including on a Return from inside. Registry key names ignore case, so SoftWare
' matches the usual SOFTWARE key.
Imports Microsoft.Win32
Namespace NetRegStg
Public Class cRegStg

#Region " ---------------------------------- COLLECT Method ----------------------------------"

    ''' <summary>
    ''' Returns a Collection with every value under Company\Product, each item keyed by its value
    ''' name. Values that are not strings are stored as their boxed data.
    ''' </summary>
    Public Function GetAllRegKey(ByVal Company As String, ByVal Product As String) As Collection

        Dim RegItem As New Collection
        Dim Chiave As Int32

        ' The keys are opened read-only. A missing key makes OpenSubKey return Nothing, and the
        ' next call on it throws NullReferenceException.
        Using SoftKey As Microsoft.Win32.RegistryKey = Microsoft.Win32.Registry.LocalMachine.OpenSubKey("SoftWare")
            Using CompKey As Microsoft.Win32.RegistryKey = SoftKey.OpenSubKey(Company)
                Using RegEntry As Microsoft.Win32.RegistryKey = CompKey.OpenSubKey(Product)

                    Dim RegistrySubItem() As String = RegEntry.GetValueNames
                    For Chiave = 0 To RegistrySubItem.Length - 1
                        RegItem.Add(RegEntry.GetValue(RegistrySubItem(Chiave), ""), RegistrySubItem(Chiave), Nothing, Nothing)
                    Next

                End Using
            End Using
        End Using

        Return RegItem

    End Function


    ''' <summary>
    ''' An empty SubKey reads directly under Product. Example: Product App with SubKey Db reads from
    ''' App\Db.
    ''' </summary>
    Public Function GetRegKey(ByVal Company As String, _
                                    ByVal Product As String, _
                                    ByVal SubKey As String, _
                                    ByVal KeyName As String) As String

        Dim SubProd As String = Product

        If SubKey <> "" Then
            SubProd = SubProd & "\" & SubKey
        End If

        Using SoftKey As Microsoft.Win32.RegistryKey = Microsoft.Win32.Registry.LocalMachine.OpenSubKey("SoftWare")
            Using CompKey As Microsoft.Win32.RegistryKey = SoftKey.OpenSubKey(Company)
                Using RegEntry As Microsoft.Win32.RegistryKey = CompKey.OpenSubKey(SubProd)

                    ' A missing value yields "" rather than an error.
                    Return CStr(RegEntry.GetValue(KeyName, ""))

                End Using
            End Using
        End Using

    End Function

#End Region


#Region " ---------------------------------- SET Method ----------------------------------"

    Public Sub SetRegKey(ByVal Company As String, _
                         ByVal Product As String, _
                         ByVal SubKey As String, _
                         ByVal KeyName As String, _
                         ByVal KeyValue As String)

        Dim SubProd As String = Product

        If SubKey <> "" Then
            SubProd = SubProd & "\" & SubKey
        End If

        ' The keys are opened writable, which under HKLM needs administrative rights. OpenSubKey
        ' never creates keys, so the whole path must already exist.
        Using SoftKey As Microsoft.Win32.RegistryKey = Microsoft.Win32.Registry.LocalMachine.OpenSubKey("SoftWare", True)
            Using CompKey As Microsoft.Win32.RegistryKey = SoftKey.OpenSubKey(Company, True)
                Using regentry As Microsoft.Win32.RegistryKey = CompKey.OpenSubKey(SubProd, True)

                    ' A String KeyValue is stored as a string value; it is created if absent or
                    ' overwritten if present.
                    regentry.SetValue(KeyName, KeyValue)

                End Using
            End Using
        End Using

    End Sub

#End Region

End Class
End Namespace
