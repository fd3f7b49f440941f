''' <summary>
''' Tells Excel that new values wait, so that it calls RefreshData.
''' </summary>
Friend Delegate Sub UpdateExcelDelegate()
