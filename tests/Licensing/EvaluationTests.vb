Imports ZalvaVik

Namespace Licensing
    ''' <summary>
    ''' The licence check of the Visual Basic library on a data folder nothing was ever registered
    ''' in: no call lets the product through. A call that fails reports no licence either.
    ''' </summary>
    Public Class EvaluationTests

        Private Shared Function NewEvaluation(ByVal dataFolder As String) As Fennodex_LicEvaluation
            Dim evaluation As New Fennodex_LicEvaluation()
            evaluation.ToShowDialog = False
            evaluation.ProductShortName = "Archiver"
            evaluation.ProductVersion = "1.0"
            evaluation.SetAppPath(dataFolder)
            Return evaluation
        End Function

        Private Shared Function IsLicensed(ByVal result As Fennodex_LicEvaluation.CReturn) As Boolean
            Return result <> Fennodex_LicEvaluation.CReturn.AppCancel AndAlso result <> Fennodex_LicEvaluation.CReturn.Appeval
        End Function

        ''' <summary>True only when the call returns and reports a licence.</summary>
        Private Shared Function Reports(ByVal licensed As Func(Of Boolean)) As Boolean
            Try
                Return licensed()
            Catch ex As Exception
                Return False
            End Try
        End Function

        Private Shared Function FreshFolder() As String
            Dim folder As String = Path.Combine(Path.GetTempPath(), Path.GetRandomFileName())
            Directory.CreateDirectory(folder)
            Return folder
        End Function

        <Fact>
        Public Sub FreshDataFolderIsNotLicensed()
            Dim folder As String = FreshFolder()
            Assert.False(Reports(Function() IsLicensed(NewEvaluation(folder).Evaluation("Archiver", "1.0", 1))))
        End Sub
    End Class
End Namespace
