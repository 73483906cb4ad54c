Imports System
Imports System.Windows
Imports System.Windows.Controls
Imports System.Windows.Threading
Imports System.Net.Mail
Imports Alverix.Agent
Imports Alverix.Core.Models
Imports Alverix.Studio.Shell.ViewModels
Imports Alverix.Studio.Services
Imports Alverix.Studio.Services.Cloudfish
Imports Alverix.Studio.Services.Mail
Imports Alverix.Studio.Shell.Views.Dialogs
Imports Alverix.Studio.Shell.Views.FTP
Imports Alverix.Studio.Shell.Views.Filerun
Imports Alverix.Studio.Shell.Views.Mail
Namespace Shell
Partial Public Class MainWindow
    Inherits Window


End Class
End Namespace
