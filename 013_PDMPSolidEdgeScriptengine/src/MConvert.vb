' Converts a Solid Edge file to another format with SaveAs. convert first checks the pair against
' supportedFormat, takes the output folder from getTargetDirectory, moves any existing output
' aside as ".old", saves, and can quit Solid Edge afterwards when configured. Success means only
' that the target file exists.
Imports VB = Microsoft.VisualBasic
Imports System.Reflection
Imports System.IO
Imports XPlmComDataTypes
Imports XPlmComDataTypes.XPlmLanguage
Imports XPlmComDataTypes.XPlmCardinality, XPlmComDataTypes.XPlmDataType


Friend Module MConvert
    ''' <summary>
    ''' Returns True only when the target file exists after SaveAs. Empty arguments return False
    ''' before logStart runs.
    ''' </summary>
    Friend Function convert(sourceFileName As String, targetFormat As String) As Boolean
        convert = False
        Try
            If String.IsNullOrEmpty(sourceFileName) Or String.IsNullOrEmpty(targetFormat) Then
                log(10, "Empty input parameter")
                Exit Try
            End If
            logStart(MethodBase.GetCurrentMethod, 2)
            Dim pPdfTempl As Boolean = False
            Dim extension As String = pUtilities.GetExtension(sourceFileName)
            Dim filename As String = Path.GetFileNameWithoutExtension(sourceFileName)

            Dim targetDir As String = getTargetDirectory(sourceFileName, targetFormat)
            ' e.g. source "C:\v\plate.par" with format "STEP" gives "plate.step" in the target
            ' directory.
            Dim targetFile As String = filename + "." + targetFormat.ToLower
            Dim target As String = Path.Combine(targetDir, targetFile)
            log(10, "Target File = " + target)
            If Not supportedFormat(extension, targetFormat) Then
                log(1, "Error: unsupported format: " + targetFormat)
                Exit Try
            End If

            ' The flag passed to SaveAs is True only for a non-drawing source converted to pdf.
            If Not stringEqualsIgnoreCase(extension, "dft") Then
                If stringEqualsIgnoreCase(targetFormat, "pdf") Then
                    pPdfTempl = True
                End If
            End If


            Dim solidEdgeProcId As Integer
            ' The process id is taken before SaveAs, so the later quit decision uses the state
            ' before the conversion.
            solidEdgeProcId = getSolidEdgeProcId()

            'If the target already exists, keep it as .old
            If File.Exists(target) Then
                ' Any older backup is deleted first because File.Move throws when the destination
                ' already exists.
                Dim backName As String = target & ".old"
                If File.Exists(backName) Then
                    File.Delete(backName)
                End If
                File.Move(target, backName)
            End If

            xplmSolidEdge.SaveAs(sourceFileName, target, pPdfTempl)

            ' Solid Edge quits only when the ConvertExitSolidEdge property reads true and the
            ' process id taken before the save was 0.
            If GetBoolFromStringVal(xplmApp.GetProperty("ConvertExitSolidEdge")) Then
                If solidEdgeProcId = 0 Then
                    xplmSolidEdge.Quit()
                End If
            End If

            'do the target file exist
            If File.Exists(target) Then
                convert = True
            Else
                log(1, "Error: Target File = " + targetFile + " not created")
            End If

        Catch ex As Exception
            errorhandler(ex)
        Finally
            logEnd(2)
        End Try
    End Function
    ''' <summary>
    ''' Case-insensitive lookup in one of two lists, chosen by whether the source is a drawing, e.g.
    ''' "par" to "STP" is True and "dft" to "stp" is False.
    ''' </summary>
    Private Function supportedFormat(modelExtension As String, targetFormat As String) As Boolean
        supportedFormat = False
        logStart(MethodBase.GetCurrentMethod, 5)
        Try
            Dim drawingTargets As String = "igs;iges;pdf;sev;dwg;dxf"
            Dim modelTargets As String = "x_t;jt;sat;igs;iges;stp;step;pdf"
            If stringEqualsIgnoreCase(modelExtension, "dft") Then
                Dim targets() As String = drawingTargets.Split(";"c)
                For Each val As String In targets
                    If stringEqualsIgnoreCase(val, targetFormat) Then
                        supportedFormat = True
                        Exit Try
                    End If
                Next
            Else
                Dim targets() As String = modelTargets.Split(";"c)
                For Each val As String In targets
                    If stringEqualsIgnoreCase(val, targetFormat) Then
                        supportedFormat = True
                        Exit Try
                    End If
                Next
            End If

        Catch ex As Exception
            errorhandler(ex)
        Finally
            logEnd(5)
        End Try
    End Function

    ''' <summary>
    ''' Reads TargetPath from the per-format transaction, e.g. "pdf" becomes
    ''' "GetSaveAsParameter_PDF". With no transaction or an empty path it falls back to the source
    ''' folder, and to the temp folder when the chosen folder does not exist.
    ''' </summary>
    Private Function getTargetDirectory(sourceFileName As String, targetFormat As String) As String
        getTargetDirectory = String.Empty
        logStart(MethodBase.GetCurrentMethod, 10)
        Try
            Dim targetDir As String = String.Empty
            Dim convertTransaction As String = "GetSaveAsParameter" + "_" + targetFormat.ToUpper
            If transactionExists(convertTransaction) Then
                Dim convertParams As IParameterList = pUtilities.GetXmlParameterList(transactionFile, convertTransaction, Nothing)
                targetDir = convertParams.FieldCollection.getItemByName2("TargetPath")
            Else
                log(10, "Transaction does not exist: " & convertTransaction)
            End If
            If String.IsNullOrEmpty(targetDir) Then
                targetDir = Path.GetDirectoryName(sourceFileName)
            End If
            log(10, "Target Directory = " + targetDir)
            If Directory.Exists(targetDir) Then
                getTargetDirectory = targetDir
            Else
                getTargetDirectory = Path.GetTempPath
            End If

        Catch ex As Exception
            log(10, ex)
        Finally
            logEnd(10)
        End Try
    End Function
End Module
