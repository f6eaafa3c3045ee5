Imports VB = Microsoft.VisualBasic
Namespace AlreRen
Public Class Logging

	Public Shared Function Check_LogFile(ByVal strFilename As String, ByVal intMaxFileSize As Integer)

		If (System.IO.File.Exists(strFilename)) Then

			'The log file exists so first find out what size it is do see if it should be archived.
			Dim objFile As System.IO.FileStream
			Dim lngLength As Integer
			objFile = New System.IO.FileStream(strFilename, System.IO.FileMode.Open, System.IO.FileAccess.Read)
			lngLength = objFile.Length
			objFile.Close()
			objFile = Nothing

			' Division is floating point, so with a limit of 2, 2047 bytes gives 1.999 and is
			' kept, while 2048 bytes rotates.
			If ((lngLength / 1024) >= intMaxFileSize) Then

				'The logfile is bigger than the maximum allowed so archive it now.
				'Rename the existing log file to a .bak file, deleting the existing old one.
				If (System.IO.File.Exists(Microsoft.VisualBasic.Left(strFilename, Len(strFilename) - 4) & ".bak")) Then System.IO.File.Delete(Microsoft.VisualBasic.Left(strFilename, Len(strFilename) - 4) & ".bak")
				' The backup name swaps the last four characters, so "app.log" becomes "app.bak";
				' File.Move fails if that file exists, hence the delete above.
				System.IO.File.Move(strFilename, Microsoft.VisualBasic.Left(strFilename, Len(strFilename) - 4) & ".bak")
				CreateLogFile(strFilename)

			End If

		End If

	End Function

	Public Shared Function CreateLogFile(ByVal strFilename As String)

		'Ok now create the log file that will be written to.
		Dim objFile As System.IO.StreamWriter


		'Create the new log file ready to record the events in 
		objFile = System.IO.File.CreateText(strFilename)
		objFile.Close()

	End Function

	Public Shared Function WriteToLogFile(ByVal strFilename As String, ByVal strLogText As String)

		' Text is dropped when the log does not exist, so CreateLogFile must run first.
		If (System.IO.File.Exists(strFilename)) Then

			Dim objFile As System.IO.StreamWriter

			objFile = New System.IO.StreamWriter(strFilename, True)
			objFile.WriteLine(strLogText)
			objFile.Close()
			objFile = Nothing

		End If

	End Function

End Class
End Namespace
