' Builds an XML register of earned hours from a DataTable and saves it to disk for display through
' an XSLT stylesheet. The object keeps its own error flag and log, and the generator resets them
' on entry. The generator writes a declaration, a stylesheet instruction and an EarnHourRegister
' root holding one Property element with the region, branch, department and date range. It then
' appends one Employee element per table row. It returns True after saving, or False with ErrorLog
' filled if any step throws.
Imports TimeManager.AttendanceProcess
Imports System.Xml
Namespace Global.TimeManager.Attendances
Public Class clsEarnLeaveAllocXML


#Region "Error Codes"

    ''' <summary>
    ''' The error state belongs to the instance, so one object shared across calls reports only the
    ''' most recent failure.
    ''' </summary>
    Private vErrorFlag As Boolean = False
    Public Property ErrorFlag() As Boolean
        Get
            Return vErrorFlag
        End Get
        Set(ByVal Value As Boolean)
            vErrorFlag = Value
        End Set
    End Property

    Private vErrorLog As String
    Public Property ErrorLog() As String
        Get
            Return vErrorLog
        End Get
        Set(ByVal Value As String)
            vErrorLog = Value
        End Set
    End Property

    Public Sub ClearErrors()
        vErrorFlag = False
        vErrorLog = String.Empty
    End Sub
#End Region

    Private vAccountId As Integer
    Public Sub New(ByVal AccountId As Integer)

        ' Only the flag is reset here; vErrorLog stays Nothing until ClearErrors runs or an error
        ' is recorded.
        vErrorFlag = False

        vAccountId = AccountId
    End Sub

    Private Function GenrateEarnXMLFile(ByVal vFilePath As String, ByVal RegionId As Integer, ByVal BranchId As Integer, ByVal DepartmentId As Integer, ByVal vFromDate As Date, ByVal vToDate As Date, ByVal tblEmpEarn As DataTable) As Boolean

        Try
            ClearErrors()

            Dim XmlDoc As New XmlDocument
            Dim XmlDec As XmlDeclaration = XmlDoc.CreateXmlDeclaration("1.0", "utf-8", Nothing)
            XmlDoc.AppendChild(XmlDec)

            Dim PI As XmlProcessingInstruction
            Dim PIValue As String
            ' The stylesheet href is relative, so the viewer looks for the XSLT file next to
            ' wherever the XML is saved.
            PIValue = "type='text/xsl' href='EmpRegisterNextPrevious.xslt'"
            PI = XmlDoc.CreateProcessingInstruction("xml-stylesheet", PIValue)
            XmlDoc.AppendChild(PI)

            Dim XmlRoot As XmlElement = XmlDoc.CreateElement("EarnHourRegister")
            XmlDoc.AppendChild(XmlRoot)

            Dim XmlProperty, xEmployeeNode As XmlNode
            XmlProperty = XmlDoc.CreateElement("Property")
            XmlRoot.AppendChild(XmlProperty)

            Dim XmlRegionId As XmlNode = XmlDoc.CreateElement("RegionId")
            ' The Integer is converted implicitly to its decimal text for InnerText.
            XmlRegionId.InnerText = RegionId
            XmlProperty.AppendChild(XmlRegionId)

            Dim XmlBranchId As XmlNode = XmlDoc.CreateElement("BranchId")
            XmlBranchId.InnerText = BranchId
            XmlProperty.AppendChild(XmlBranchId)

            Dim XmlDepartmentId As XmlNode = XmlDoc.CreateElement("DepartmentId")
            XmlDepartmentId.InnerText = DepartmentId
            XmlProperty.AppendChild(XmlDepartmentId)

            Dim XmlFromDate As XmlNode = XmlDoc.CreateElement("FromDate")
            ' In a custom format the "/" is the current culture's date separator, so day 5 of
            ' month 3 gives 05/03 plus the year, or 05.03 under a culture that uses dots.
            XmlFromDate.InnerText = vFromDate.ToString("dd/MM/yyyy")
            XmlProperty.AppendChild(XmlFromDate)

            Dim XmlToDate As XmlNode = XmlDoc.CreateElement("ToDate")
            XmlToDate.InnerText = vToDate.ToString("dd/MM/yyyy")
            XmlProperty.AppendChild(XmlToDate)

            ' An empty table still produces a valid file that has only the Property element.
            For Each dr As DataRow In tblEmpEarn.Rows
                Dim vId As Integer = Convert.ToInt32(dr("EmpId"))
                ' A DBNull in any of these columns makes the String conversion throw, so the
                ' method returns False and no file is saved.
                Dim vEmpCode As String = dr("EmpCode")
                Dim vEmpName As String = dr("EmpName")
                Dim vTotalHours As String = dr("TotalHours")
                ' Source and element names differ: EarnedHours is written as WeekEarn,
                ' TotalEarnedHours as TotalEarn, ActualEarnedHours as Hours and Day as Days.
                Dim vWeekEarn As String = dr("EarnedHours")
                Dim vTotalEarn As String = dr("TotalEarnedHours")
                Dim vHours As String = dr("ActualEarnedHours")
                Dim vCash As String = dr("Cash")
                Dim vDays As String = dr("Day")

                xEmployeeNode = XmlDoc.CreateElement("Employee")
                ' Each Employee element is a sibling of Property under the root, not a child of
                ' it.
                XmlRoot.AppendChild(xEmployeeNode)

                Dim xId As XmlNode = XmlDoc.CreateElement("Id")
                xId.InnerText = vId
                xEmployeeNode.AppendChild(xId)

                Dim xEmpCode As XmlNode = XmlDoc.CreateElement("EmpCode")
                xEmpCode.InnerText = vEmpCode
                xEmployeeNode.AppendChild(xEmpCode)

                Dim xEmpName As XmlNode = XmlDoc.CreateElement("EmpName")
                xEmpName.InnerText = vEmpName
                xEmployeeNode.AppendChild(xEmpName)

                Dim xTotalHours As XmlNode = XmlDoc.CreateElement("TotalHours")
                xTotalHours.InnerText = vTotalHours
                xEmployeeNode.AppendChild(xTotalHours)

                Dim xWeekEarn As XmlNode = XmlDoc.CreateElement("WeekEarn")
                xWeekEarn.InnerText = vWeekEarn
                xEmployeeNode.AppendChild(xWeekEarn)

                Dim xTotalEarn As XmlNode = XmlDoc.CreateElement("TotalEarn")
                xTotalEarn.InnerText = vTotalEarn
                xEmployeeNode.AppendChild(xTotalEarn)

                Dim xHours As XmlNode = XmlDoc.CreateElement("Hours")
                xHours.InnerText = vHours
                xEmployeeNode.AppendChild(xHours)

                Dim xCash As XmlNode = XmlDoc.CreateElement("Cash")
                xCash.InnerText = vCash
                xEmployeeNode.AppendChild(xCash)

                Dim xDays As XmlNode = XmlDoc.CreateElement("Days")
                xDays.InnerText = vDays
                xEmployeeNode.AppendChild(xDays)

            Next


            ' Save runs only after the whole document is built, and it replaces any existing file
            ' at the path.
            XmlDoc.Save(vFilePath)

            Return True
        Catch ex As Exception
            vErrorFlag = True
            vErrorLog = "GenrateEarnXMLFile XML: " & ex.Message
            Return False
        End Try
    End Function

End Class
End Namespace
