Imports Outlook = Microsoft.Office.Interop.Outlook
