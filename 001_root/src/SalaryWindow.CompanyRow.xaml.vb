' Prepares the salary window's initial data for the current year and month on a background thread,
' then applies it once the await resumes. It also opens a company's salary settings dialog after
' reloading that company's persisted values off the UI thread. On a successful save, the settings
' are applied to the row and its parent company. The company row type raises change notifications
' only for IsActive.
Imports System.Collections.ObjectModel
Imports System.Xml.Serialization
Imports System.Windows
Imports System.Windows.Controls
Imports System.Windows.Input
Imports Newtonsoft.Json

Partial Public Class SalaryWindow
    Inherits System.Windows.Window

    Public Async Function PrepareInitialLoadAsync() As Task
        ' Year and month are read here and passed in, so the background work receives fixed
        ' values.
        Dim year As Integer = DateTime.Now.Year
        Dim month As Integer = DateTime.Now.Month
        Await Task.Run(Sub() PrepareInitialLoad(year, month))
        ' Runs after the await completes, on the caller's context, so prepared data is applied
        ' only once preparation has finished.
        ApplyPreparedInitialLoad()
    End Function

    Private Async Sub OpenCompanySalarySettings(company As SalaryCompanyRow)
        If company Is Nothing Then Return

        ' Saved so the Finally block restores the cursor that was in effect, not just the default.
        Dim previousCursor = Mouse.OverrideCursor
        Dim settingsWindow As SalaryCompanySettingsWindow

        Try
            Mouse.OverrideCursor = Cursors.Wait
            Await Task.Run(Sub() SalaryCompanySettingsWindow.RefreshPersistedValues(company))
            settingsWindow = New SalaryCompanySettingsWindow(company) With {
                .Owner = Me
            }
        Catch ex As Exception
            MessageBox.Show("Подесувањата за фирмата не може да се вчитаат." & Environment.NewLine & ex.Message, "Подесувања за плата", MessageBoxButton.OK, MessageBoxImage.Error)
            ' Returning here on any load or construction failure keeps ShowDialog from running
            ' with an unassigned window.
            Return
        Finally
            Mouse.OverrideCursor = previousCursor
        End Try

        ' ShowDialog returns a nullable Boolean; settings apply only on an explicit True.
        If settingsWindow.ShowDialog() = True Then
            ApplyCompanySalarySettings(company, company.Parent_Company)
            ' Needed because SalaryCompanyRow notifies only for IsActive, so other changed values
            ' would not reach bound cells.
            CompaniesGrid.Items.Refresh()
        End If
    End Sub

End Class

Public Class SalaryCompanyRow
    Implements System.ComponentModel.INotifyPropertyChanged

    Public Event PropertyChanged As System.ComponentModel.PropertyChangedEventHandler Implements System.ComponentModel.INotifyPropertyChanged.PropertyChanged

    Private _isActive As Boolean

    Public Property Company_ID As String
    Public Property Company_IDs As New List(Of String)()
    Public Property Short_Name As String
    Public Property SifraVidObvrznik As String
    Public Property SifraVidObvrska As String
    Public Property Employees_Count As Integer
    Public Property Parent_Company As Company
    Public Property Employees As New List(Of Emploeyee_Result)()
    Public Property EmployeeDetails As New Dictionary(Of Integer, ObservableCollection(Of SalaryDetailRow))()
    Public Property EmployeeDetailsPeriodKey As String
    Public Property Months As New List(Of SalaryMonthStatus)()

    ''' <summary>
    ''' Kept out of Newtonsoft JSON output.
    ''' </summary>
    <Newtonsoft.Json.JsonIgnore>
    Public Property IsActive As Boolean
        Get
            Return _isActive
        End Get
        Set(value As Boolean)
            ' Notifies only on an actual change, so assigning the same value triggers no binding
            ' update.
            If _isActive <> value Then
                _isActive = value
                RaiseEvent PropertyChanged(Me, New System.ComponentModel.PropertyChangedEventArgs(NameOf(IsActive)))
            End If
        End Set
    End Property

End Class
