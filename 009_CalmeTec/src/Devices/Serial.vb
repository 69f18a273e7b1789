Imports System.Management

Namespace Devices
''' <summary>
''' Hardware identifiers; the Crypted variants pass the same values through CalmeTec.Crypto.Encrypt.
''' </summary>
Public Class Serial
    ''' <summary>
    ''' la funzione restituisce l単dirizzo MAC relativo alla scheda
    ''' </summary>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public Shared Function MACAddress() As String

		'Unitэ presente : NetworkAdapter
		Dim objMgmt As System.Management.ManagementObjectSearcher = New System.Management.ManagementObjectSearcher("Select * From Win32_NetworkAdapter")
		Dim objMgmtCollection As System.Management.ManagementObjectCollection = objMgmt.Get
		Dim objItem As ManagementObject
		Dim strMsg As String = ""

        'Scrive l'indirizzo MAC relativo unicamente alla scheda attiva
        For Each objItem In objMgmtCollection

            ' An error on one adapter is ignored and the next adapter is tried.
            Try

                ' Concatenating with "" turns a null status into "", so only adapters reporting
                ' any status value qualify, including a status of 0.
                If Not ("" & objItem("NetConnectionStatus") = "") Then 'Controlla le connessioni nella scheda ...valore default stato "" (== null) (Match pattern)

                    strMsg = objItem("MACAddress")
                    Exit For

                End If

            Catch ex As Exception
                'nothing
            End Try

        Next

        ' Empty when no adapter qualifies.
        Return strMsg

    End Function
    ''' <summary>
    ''' Ottiene il sererial number della periferica fisica di archivio (di solito il primo disco rigido)
    ''' </summary>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public Shared Function GetHDSerialPhysical() As String

        Dim strSerial As String

        Try

			'Vedi le query per WMI su http://msdn.microsoft.com/en-us/library/aa394597(VS.85).aspx
			Dim objMgmtPhysicalDrive As New System.Management.ManagementObjectSearcher("SELECT * FROM Win32_PhysicalMedia")

			strSerial = ""
			Dim objItem As ManagementObject

			'nel caso in cui il drive si contenesse pi di un disco rigido
			'per ora interessa il primo che restituisce il sistema
			For Each objItem In objMgmtPhysicalDrive.Get
				' The first non-empty serial wins, in the order WMI enumerates the media.
				If Not objItem("SerialNumber") Is Nothing Then
					If objItem("SerialNumber") <> "" Then
						strSerial = objItem("SerialNumber")
						Exit For
					End If
				End If
			Next

			' Returns "" when every serial is empty, which differs from the failure value below.
			Return strSerial.Trim

		Catch ex As Exception
			'nothing
		End Try

        ' Reached only when the query throws.
        Return "NESSUNSERIALEFISICO"

    End Function
    ''' <summary>
    ''' Ottiene il sererial number della periferica Logica di archivio (di solito il drive C)
    ''' </summary>
    ''' <returns></returns>
    ''' <remarks>Viene preso in considerazione il drive C poich tipicamente ivi risiede il sistema operativo</remarks>
    Public Shared Function GetHDSerialLogical() As String

		Try

			' da 1-99... 1 rappresenta il Drive logico A: o Drive 0 100-999 float drives 10,000-10,999 network drives 
			' 65,536+ network drives 131,072+ CD drives

			Dim sCDrive As New ManagementObject("Win32_LogicalDisk.DeviceID=""C:""")
			'Drive logico C:
			Dim oSerialNumber As PropertyData = sCDrive.Properties("VolumeSerialNumber") ' get the serial # from the mgmtObj

			' A null serial makes ToString throw, which falls through to the fixed return value.
			Return oSerialNumber.Value.ToString ' return its value

		Catch ex As Exception
			'nothing
		End Try

		Return "NESSUNSERIALELOGICO"

    End Function

    ''' <summary>
    ''' Restituisce il seriale della CPU
    ''' </summary>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public Shared Function GetCPUID() As String

        Dim uid As String = String.Empty
        Dim mc As New ManagementClass("Win32_Processor")
        Dim moc As ManagementObjectCollection = mc.GetInstances()
        Dim id As String = String.Empty

        For Each mo As ManagementObject In moc
            If uid = String.Empty Then
                ' Keeps the first processor's id; a null ProcessorId throws here, since nothing
                ' catches it.
                uid = mo.Properties("ProcessorId").Value.ToString()
            End If
        Next
        Return uid

    End Function

    ''' <summary>
    ''' The fixed failure values are encrypted too, so callers cannot spot them by plain comparison.
    ''' </summary>
    Public Shared Function GetHDSerialPhysicalCrypted() As String
        Return CalmeTec.Crypto.Encrypt(CalmeTec.Devices.Serial.GetHDSerialPhysical)
    End Function
    Public Shared Function GetHDSerialLogicalCrypted() As String
        Return CalmeTec.Crypto.Encrypt(CalmeTec.Devices.Serial.GetHDSerialLogical)
    End Function
    Public Shared Function GetCPUIDCrypted() As String
        Return CalmeTec.Crypto.Encrypt(CalmeTec.Devices.Serial.GetCPUID)
    End Function

End Class
End Namespace
