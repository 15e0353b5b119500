-- Fixed rows that the code's own ids need. Safe to load again.

-- Attendance status ids as the code stores and compares them (src/TimeManager/clsEnums.vb).
INSERT INTO tblAttendanceStatus (Id, Name) VALUES
  (1, 'Present'),
  (2, 'Absent'),
  (3, 'OnWorkOff'),
  (4, 'OnHoliday'),
  (5, 'OnLeave'),
  (6, 'PresentOnHoliday')
ON DUPLICATE KEY UPDATE Name = VALUES(Name);

-- Action URL for the URL type that getNotify passes to clsComman.GetActionURL
-- (late/early flag request notifications).
INSERT INTO tblActionURL (URLType, URL) VALUES
  ('ALEFlagReq', 'Attendance/LateEarlyFlagRequest.aspx')
ON DUPLICATE KEY UPDATE URL = URL;
