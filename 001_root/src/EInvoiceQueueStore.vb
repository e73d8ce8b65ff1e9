Imports System.IO
Imports Newtonsoft.Json

''' <summary>
''' Handles persisting EInvoiceDraft objects as JSON files per company.
''' </summary>
Public NotInheritable Class EInvoiceQueueStore

    Private Sub New()
    End Sub

    ''' <summary>
    ''' Serialises the draft to disk and returns the file path.
    ''' </summary>
    Public Shared Function SaveDraft(draft As EInvoiceDraft) As String

        If draft Is Nothing Then Throw New ArgumentNullException(NameOf(draft))

        ' Ensure we have a persistent ID
        If String.IsNullOrWhiteSpace(draft.QueueId) Then
            draft.QueueId = Guid.NewGuid().ToString("N")
        End If
        Dim dir = GetCompanyDirectory(draft.CompanyKey)
        Directory.CreateDirectory(dir)

        Dim filePath = Path.Combine(dir, draft.QueueId & ".json")
        If Not File.Exists(filePath) Then
            draft.CreatedAt = DateTime.Now
        End If
        Dim tmpPath = filePath & ".tmp"

        ' Atomic-ish write: write to temp then move.
        File.WriteAllText(tmpPath, JsonConvert.SerializeObject(draft, Newtonsoft.Json.Formatting.Indented))
        File.Move(tmpPath, filePath, True)

        Return filePath
    End Function

    ''' <summary>Loads all persisted drafts for the given company.</summary>
    Public Shared Function LoadDrafts(companyKey As String) As List(Of EInvoiceDraft)
        Dim dir = GetCompanyDirectory(companyKey)
        If Not Directory.Exists(dir) Then Return New List(Of EInvoiceDraft)()

        Dim result As New List(Of EInvoiceDraft)
        For Each jsonFile In Directory.EnumerateFiles(dir, "*.json")
            Try
                Dim draft = JsonConvert.DeserializeObject(Of EInvoiceDraft)(File.ReadAllText(jsonFile))
                If draft IsNot Nothing Then result.Add(draft)
            Catch
                ' Skip files that cannot be parsed.
            End Try
        Next
        Return result.OrderByDescending(Function(x) x.CreatedAt).ToList()
    End Function

    ''' <summary>Loads all persisted drafts across all companies for this application.</summary>
    Public Shared Function LoadAllDrafts() As List(Of EInvoiceDraft)
        Dim baseDir = Path.Combine(
            Environment.GetFolderPath(Environment.SpecialFolder.LocalApplicationData),
            "Drasavo B", "EInvoiceQueue")

        If Not Directory.Exists(baseDir) Then Return New List(Of EInvoiceDraft)()

        Dim result As New List(Of EInvoiceDraft)
        For Each jsonFile In Directory.EnumerateFiles(baseDir, "*.json", SearchOption.AllDirectories)
            Try
                Dim draft = JsonConvert.DeserializeObject(Of EInvoiceDraft)(File.ReadAllText(jsonFile))
                If draft IsNot Nothing Then result.Add(draft)
            Catch
            End Try
        Next
        Return result.OrderByDescending(Function(x) x.CreatedAt).ToList()
    End Function

    Public Shared Function GetCompanyDirectory(companyKey As String) As String

        Dim key = If(companyKey, "default")
        Dim safeName = New String(key.Select(Function(ch) If(Path.GetInvalidFileNameChars().Contains(ch), "_"c, ch)).ToArray())
        Return Path.Combine(
            Environment.GetFolderPath(Environment.SpecialFolder.LocalApplicationData),
            "Drasavo B", "EInvoiceQueue", safeName)

    End Function

End Class
