-- Stored procedures, group C (MariaDB). Loaded after 01_tables.sql and 02_fixed_rows.sql.
--  (a) the procedures that the helper methods of FENROTODataHelper.LeaveAndFlags.vb, .LateEarlyActions.vb,
--      .AttendanceProcess.vb and .Settings.vb
--      call (only those with a caller in the library);
--  (b) the procedures that the classes of the larger program call: ErrorHandlerClass, clsComman,
--      Notification, Employee, Leave, HolidayHours, Shift and JobRoles.
-- Arguments arrive as the VB code sends them: quoted text ('12', '2026-12-01', '2026-12-01 08:00:00'),
-- numbers, or typed parameters, in the order the VB writes (EXEC text) or adds them (CommandType.
-- StoredProcedure). A procedure read with ExecuteScalar returns one row with one column, or no row
-- where the caller treats Nothing as 0 / none.
--
-- Punch sources (tblAttendanceLog.VerifyMode): the FP readers take 'FP' only, FPHW 'FP' and 'HW',
-- FPPWD 'FP' and 'PWD', the plain readers every mode. Windows are inclusive at both ends.
--
-- Late/early flags (tblAttendanceRegister.Late_Early_Status, tblLateEarlyAction.AttFlag): 1 clocked in
-- late, 3 clocked out early, 7 clocked in early, 9 clocked out late, 11 clocked in without a shift;
-- the flag plus one (2, 4, 8, 10, 12) is its approved / actioned state. 0 is normal.

DELIMITER $$

-- =============================================================================== punches (9, 11)

-- GetEmpTimeLogFPHWLastTr: the employee's FP and HW punches from the last processed time on.
DROP PROCEDURE IF EXISTS spGetEmpTimeLogFPHWLastTr$$
CREATE PROCEDURE spGetEmpTimeLogFPHWLastTr(IN p_EmpId INT, IN p_FromDate DATETIME, IN p_ToDate DATETIME)
BEGIN
  CALL spReadPunches(p_EmpId, NULL, NULL, p_FromDate, p_ToDate, 'FP,HW');
END$$

-- GetEmpTimeLogByDateTraFP: the employee's FP punches at one branch.
DROP PROCEDURE IF EXISTS spGetEmpAttLogForTraFP$$
CREATE PROCEDURE spGetEmpAttLogForTraFP(IN p_EmpId INT, IN p_FromDate DATETIME, IN p_ToDate DATETIME, IN p_BranchId INT)
BEGIN
  CALL spReadPunches(p_EmpId, NULL, p_BranchId, p_FromDate, p_ToDate, 'FP');
END$$

-- GetEmpTimeLogByDateTraFPHW: the employee's FP and HW punches at one branch.
DROP PROCEDURE IF EXISTS spGetEmpAttLogForTraFPHW$$
CREATE PROCEDURE spGetEmpAttLogForTraFPHW(IN p_EmpId INT, IN p_FromDate DATETIME, IN p_ToDate DATETIME, IN p_BranchId INT)
BEGIN
  CALL spReadPunches(p_EmpId, NULL, p_BranchId, p_FromDate, p_ToDate, 'FP,HW');
END$$

-- GetTimeLogForAxBranchFP: FP punches of device user p_DUID at an aux branch.
DROP PROCEDURE IF EXISTS spGetTimeLogForAxBranchFP$$
CREATE PROCEDURE spGetTimeLogForAxBranchFP(IN p_DUID INT, IN p_FromDate DATETIME, IN p_ToDate DATETIME, IN p_BranchId INT)
BEGIN
  CALL spReadPunches(NULL, p_DUID, p_BranchId, p_FromDate, p_ToDate, 'FP');
END$$

-- GetTimeLogForAxBranchFPHW: FP and HW punches of device user p_DUID at an aux branch.
DROP PROCEDURE IF EXISTS spGetTimeLogForAxBranchFPHW$$
CREATE PROCEDURE spGetTimeLogForAxBranchFPHW(IN p_DUID INT, IN p_FromDate DATETIME, IN p_ToDate DATETIME, IN p_BranchId INT)
BEGIN
  CALL spReadPunches(NULL, p_DUID, p_BranchId, p_FromDate, p_ToDate, 'FP,HW');
END$$

-- GetTimeLogForAxBranchFPLastTR: as spGetTimeLogForAxBranchFP; the caller starts the window at the
-- last processed time instead of midnight.
DROP PROCEDURE IF EXISTS spGetTimeLogForAxBranchFPLastTR$$
CREATE PROCEDURE spGetTimeLogForAxBranchFPLastTR(IN p_DUID INT, IN p_FromDate DATETIME, IN p_ToDate DATETIME, IN p_BranchId INT)
BEGIN
  CALL spReadPunches(NULL, p_DUID, p_BranchId, p_FromDate, p_ToDate, 'FP');
END$$

-- GetTimeLogForAxBranchFPHWLastTR
DROP PROCEDURE IF EXISTS spGetTimeLogForAxBranchFPHWLastTR$$
CREATE PROCEDURE spGetTimeLogForAxBranchFPHWLastTR(IN p_DUID INT, IN p_FromDate DATETIME, IN p_ToDate DATETIME, IN p_BranchId INT)
BEGIN
  CALL spReadPunches(NULL, p_DUID, p_BranchId, p_FromDate, p_ToDate, 'FP,HW');
END$$

-- GetEmpTimeLogForLastTR: the employee's punches (every mode) at one branch from the last processed time.
DROP PROCEDURE IF EXISTS spGetEmpTimeLogForLastTR$$
CREATE PROCEDURE spGetEmpTimeLogForLastTR(IN p_EmpId INT, IN p_FromDate DATETIME, IN p_ToDate DATETIME, IN p_BranchId INT)
BEGIN
  CALL spReadPunches(p_EmpId, NULL, p_BranchId, p_FromDate, p_ToDate, NULL);
END$$

-- GetEmpTimeLogForLastTRFPPWD
DROP PROCEDURE IF EXISTS spGetEmpTimeLogForLastTRFPPWD$$
CREATE PROCEDURE spGetEmpTimeLogForLastTRFPPWD(IN p_EmpId INT, IN p_FromDate DATETIME, IN p_ToDate DATETIME, IN p_BranchId INT)
BEGIN
  CALL spReadPunches(p_EmpId, NULL, p_BranchId, p_FromDate, p_ToDate, 'FP,PWD');
END$$

-- GetEmpTimeLogForLastTRFP
DROP PROCEDURE IF EXISTS spGetEmpTimeLogForLastTRFP$$
CREATE PROCEDURE spGetEmpTimeLogForLastTRFP(IN p_EmpId INT, IN p_FromDate DATETIME, IN p_ToDate DATETIME, IN p_BranchId INT)
BEGIN
  CALL spReadPunches(p_EmpId, NULL, p_BranchId, p_FromDate, p_ToDate, 'FP');
END$$

-- GetEmpTimeLogForLastTRFPHW
DROP PROCEDURE IF EXISTS spGetEmpTimeLogForLastTRFPHW$$
CREATE PROCEDURE spGetEmpTimeLogForLastTRFPHW(IN p_EmpId INT, IN p_FromDate DATETIME, IN p_ToDate DATETIME, IN p_BranchId INT)
BEGIN
  CALL spReadPunches(p_EmpId, NULL, p_BranchId, p_FromDate, p_ToDate, 'FP,HW');
END$$

-- =============================================================================== time records (11)

-- GetEmpLastTimeRecord: the employee's current time records of the day (rows reset by a reprocess, 3/4,
-- and deleted ones, 8, left out), oldest first (the caller keeps the
-- last row). An open record has OutTime 1900-01-01 00:00:00, never NULL (the caller converts it).
DROP PROCEDURE IF EXISTS spGetEmpLastTimeRecord$$
CREATE PROCEDURE spGetEmpLastTimeRecord(IN p_EmpId INT, IN p_ProDate DATE)
BEGIN
  SELECT IFNULL(t.InTime, CAST('1900-01-01 00:00:00' AS DATETIME))  AS InTime,
         IFNULL(t.OutTime, CAST('1900-01-01 00:00:00' AS DATETIME)) AS OutTime
    FROM tblTimeRecord t
   WHERE t.Employee_id = p_EmpId
     AND t.Date = p_ProDate
     AND t.ChangeStatus_Id NOT IN (3, 4, 8)
   ORDER BY t.InTime, t.id;
END$$

-- CheckEmployeeManualAtt: the employee's current manually entered time records of the day (any row
-- means the day is left as entered); stale (3, 4) and deleted (8) records are left out.
DROP PROCEDURE IF EXISTS spCheckEmployeeManualAtt$$
CREATE PROCEDURE spCheckEmployeeManualAtt(IN p_EmpId INT, IN p_ProDate DATE)
BEGIN
  SELECT t.Employee_id,
         t.Shift_id,
         t.AttReg_Id,
         t.Date,
         IFNULL(t.InTime, CAST('1900-01-01 00:00:00' AS DATETIME))             AS InTime,
         IFNULL(t.OutTime, CAST('1900-01-01 00:00:00' AS DATETIME))            AS OutTime,
         t.Branch_ID                                                           AS Branch_Id
    FROM tblTimeRecord t
   WHERE t.Employee_id = p_EmpId
     AND t.Date = p_ProDate
     AND t.IsManual = 1
     AND t.ChangeStatus_Id NOT IN (3, 4, 8)
   ORDER BY t.InTime, t.id;
END$$

-- GetTRCurrentTSInOutPreviousDate: time records of the previous day (at the branch) whose in and out
-- stamps both fall on the current day or later, i.e. built from the current day's punches; stale
-- (3, 4) and deleted (8) records are left out.
DROP PROCEDURE IF EXISTS spGetTRCurrentTSInOutPreviousDate$$
CREATE PROCEDURE spGetTRCurrentTSInOutPreviousDate(IN p_EmpId INT, IN p_PreviousDate DATE, IN p_CurrentDate DATETIME, IN p_BranchId INT)
BEGIN
  SELECT t.id, t.AttReg_Id, t.Date, t.InTime, t.OutTime
    FROM tblTimeRecord t
   WHERE t.Employee_id = p_EmpId
     AND t.Date = p_PreviousDate
     AND t.Branch_ID = p_BranchId
     AND t.ChangeStatus_Id NOT IN (3, 4, 8)
     AND t.InTime >= p_CurrentDate
     AND t.OutTime >= p_CurrentDate
   ORDER BY t.InTime, t.id;
END$$

-- =============================================================================== attendance register

-- UpdateAttendanceRegisterByATtID
DROP PROCEDURE IF EXISTS spUpdateAttendanceRegister$$
CREATE PROCEDURE spUpdateAttendanceRegister(IN p_AttRegId INT, IN p_AttStatus INT)
BEGIN
  UPDATE tblAttendanceRegister SET AttStatus = p_AttStatus WHERE id = p_AttRegId;
END$$

-- CheckEmployeeAttFlag: the register row when it carries late/early flag p_AttFlag.
DROP PROCEDURE IF EXISTS spCheckEmployeeAttFlag$$
CREATE PROCEDURE spCheckEmployeeAttFlag(IN p_AttRegId INT, IN p_AttFlag INT)
BEGIN
  SELECT ar.id, ar.Attendance_Date, ar.AttStatus, ar.Late_Early_Status
    FROM tblAttendanceRegister ar
   WHERE ar.id = p_AttRegId
     AND ar.Late_Early_Status = p_AttFlag;
END$$

-- UpdateAttRegLENormal: clears the register row's late/early flag.
DROP PROCEDURE IF EXISTS spUpdateAttRegLENormal$$
CREATE PROCEDURE spUpdateAttRegLENormal(IN p_AttRegId INT)
BEGIN
  UPDATE tblAttendanceRegister SET Late_Early_Status = 0 WHERE id = p_AttRegId;
END$$

-- AttendanceRegisterDataEmpXML: register rows from p_FromDate to p_ToDate (whole days) of the employees
-- listed as <Emp><id>1</id><id>2</id></Emp>.
DROP PROCEDURE IF EXISTS spRptAttendanceRegDataEmpXML$$
CREATE PROCEDURE spRptAttendanceRegDataEmpXML(IN p_FromDate DATETIME, IN p_ToDate DATETIME, IN p_EmpIDs LONGTEXT)
BEGIN
  DECLARE v_ids LONGTEXT;
  SET v_ids = REPLACE(TRIM(ExtractValue(p_EmpIDs, '//id')), ' ', ',');
  SELECT ar.Late_Early_Status, ar.Employee_ID, ar.id, ar.Attendance_Date, ar.AttStatus, ar.Branch_Id
    FROM tblAttendanceRegister ar
   WHERE ar.Attendance_Date BETWEEN DATE(p_FromDate) AND DATE(p_ToDate)
     AND FIND_IN_SET(CAST(ar.Employee_ID AS CHAR), v_ids) > 0
   ORDER BY ar.Attendance_Date, ar.Employee_ID, ar.id;
END$$

-- =============================================================================== total hours (11)

-- GetEmpTotalHoursData: variable-pattern totals of the register rows listed as <AttReg><id>..</id></AttReg>.
DROP PROCEDURE IF EXISTS spRptGetEmployeeHours$$
CREATE PROCEDURE spRptGetEmployeeHours(IN p_vAttXml LONGTEXT)
BEGIN
  DECLARE v_ids LONGTEXT;
  SET v_ids = REPLACE(TRIM(ExtractValue(p_vAttXml, '//id')), ' ', ',');
  SELECT h.AttReg_Id, h.Branch_Id, h.TotalHours, h.BreakHours
    FROM tblAttTotalHours h
   WHERE FIND_IN_SET(CAST(h.AttReg_Id AS CHAR), v_ids) > 0
   ORDER BY h.AttReg_Id, h.id;
END$$

-- GetEmpShiftTotalHoursData: shift-pattern totals of the listed register rows.
DROP PROCEDURE IF EXISTS spRptGetShiftTotalHours$$
CREATE PROCEDURE spRptGetShiftTotalHours(IN p_vAttRegXml LONGTEXT)
BEGIN
  DECLARE v_ids LONGTEXT;
  SET v_ids = REPLACE(TRIM(ExtractValue(p_vAttRegXml, '//id')), ' ', ',');
  SELECT h.AttReg_Id, h.Branch_Id, h.ActualHours, h.Early_DeHours, h.Late_DeHours, h.DeductedHour,
         h.BreakHours, h.IsDefault
    FROM tblShAttTotalHours h
   WHERE FIND_IN_SET(CAST(h.AttReg_Id AS CHAR), v_ids) > 0
   ORDER BY h.AttReg_Id, h.id;
END$$

-- DeleteWeekEnd: the employee's stored week row ending on p_WeekEnd.
DROP PROCEDURE IF EXISTS spDeleteWeekEnd$$
CREATE PROCEDURE spDeleteWeekEnd(IN p_EmpId INT, IN p_WeekEnd DATE)
BEGIN
  DELETE FROM tblEmpWeekTotal WHERE Emp_Id = p_EmpId AND WeekEnd = p_WeekEnd;
END$$

-- =============================================================================== late / early actions (10)

-- StoreLateEarlyAction (called by name; parameters in the order added: @AttRegId, @NotiId, @AttFalg,
-- @RequestFor, @RequestOn, @Status). RequestFor is the approver the notification went to.
DROP PROCEDURE IF EXISTS spStoreLateEarlyAction$$
CREATE PROCEDURE spStoreLateEarlyAction(IN p_AttRegId BIGINT, IN p_NotiId BIGINT, IN p_AttFalg SMALLINT,
                                        IN p_RequestFor BIGINT, IN p_RequestOn DATETIME, IN p_Status SMALLINT)
BEGIN
  INSERT INTO tblLateEarlyAction (AttRegId, Noti_Id, AttFlag, RequestFor, RequestOn, Status)
  VALUES (p_AttRegId, p_NotiId, p_AttFalg, p_RequestFor, p_RequestOn, p_Status);
END$$

-- GetLEApproveStatus: the approver's actions with flag p_AttFlag on the register row.
DROP PROCEDURE IF EXISTS spGetLEApproveStatus$$
CREATE PROCEDURE spGetLEApproveStatus(IN p_AttRegId INT, IN p_RequestFor INT, IN p_AttFlag INT)
BEGIN
  SELECT a.id, a.AttRegId, a.Noti_Id, a.RequestFor, a.Status
    FROM tblLateEarlyAction a
   WHERE a.AttRegId = p_AttRegId
     AND a.RequestFor = p_RequestFor
     AND a.AttFlag = p_AttFlag
   ORDER BY a.id;
END$$

-- CheckLateEarlyActionExits: any row means the approver already holds an action with the flag or its
-- approved state (p_AppAttFlag = flag + 1) on the register row.
DROP PROCEDURE IF EXISTS spCheckLateEarlyActionExits$$
CREATE PROCEDURE spCheckLateEarlyActionExits(IN p_AttRegId INT, IN p_RequestFor INT, IN p_AttFlag INT, IN p_AppAttFlag INT)
BEGIN
  SELECT a.id, a.AttRegId, a.Noti_Id, a.AttFlag, a.RequestFor, a.Status
    FROM tblLateEarlyAction a
   WHERE a.AttRegId = p_AttRegId
     AND a.RequestFor = p_RequestFor
     AND a.AttFlag IN (p_AttFlag, p_AppAttFlag)
   ORDER BY a.id;
END$$

-- DeleteLEAction
DROP PROCEDURE IF EXISTS spDeleteLEAction$$
CREATE PROCEDURE spDeleteLEAction(IN p_AttRegId INT, IN p_RequestFor INT, IN p_LEId INT)
BEGIN
  DELETE FROM tblLateEarlyAction
   WHERE id = p_LEId AND AttRegId = p_AttRegId AND RequestFor = p_RequestFor;
END$$

-- DeleteLeNotifi: EXEC spDeleteLeNotifi @NotiId, @AttRegId (notification id first).
DROP PROCEDURE IF EXISTS spDeleteLeNotifi$$
CREATE PROCEDURE spDeleteLeNotifi(IN p_NotiId INT, IN p_AttRegId INT)
BEGIN
  DELETE FROM tblNotification WHERE Id = p_NotiId AND RefId = p_AttRegId;
END$$

-- DeleteLEActionByAttRegId
DROP PROCEDURE IF EXISTS spDeleteLEActionByAttRegId$$
CREATE PROCEDURE spDeleteLEActionByAttRegId(IN p_AttRegId INT)
BEGIN
  DELETE FROM tblLateEarlyAction WHERE AttRegId = p_AttRegId;
END$$

-- DeleteLENotiByAttRegId: the register row's attendance notifications (getNotify adds them with
-- Module 'RAttendance' and RefId = the register id).
DROP PROCEDURE IF EXISTS spDeleteLENotiByAttRegId$$
CREATE PROCEDURE spDeleteLENotiByAttRegId(IN p_AttRegId INT)
BEGIN
  DELETE FROM tblNotification WHERE RefId = p_AttRegId AND Module = 'RAttendance';
END$$

-- The five "already flagged or approved" checks: a row when the employee's register row of the day
-- carries the flag or its approved state (flag + 1), or holds an action with either.
DROP PROCEDURE IF EXISTS spCheckEmpFlagOrApp$$
CREATE PROCEDURE spCheckEmpFlagOrApp(IN p_EmpId INT, IN p_AttDate DATE, IN p_Flag INT)
BEGIN
  SELECT ar.id, ar.Late_Early_Status
    FROM tblAttendanceRegister ar
   WHERE ar.Employee_ID = p_EmpId
     AND ar.Attendance_Date = p_AttDate
     AND (ar.Late_Early_Status IN (p_Flag, p_Flag + 1)
          OR EXISTS (SELECT 1 FROM tblLateEarlyAction a WHERE a.AttRegId = ar.id AND a.AttFlag IN (p_Flag, p_Flag + 1)));
END$$

DROP PROCEDURE IF EXISTS spCheckEmpLateORApp$$
CREATE PROCEDURE spCheckEmpLateORApp(IN p_EmpId INT, IN p_AttDate DATE)
BEGIN
  CALL spCheckEmpFlagOrApp(p_EmpId, p_AttDate, 1);
END$$

DROP PROCEDURE IF EXISTS spCheckEmpEarlyOrApp$$
CREATE PROCEDURE spCheckEmpEarlyOrApp(IN p_EmpId INT, IN p_AttDate DATE)
BEGIN
  CALL spCheckEmpFlagOrApp(p_EmpId, p_AttDate, 3);
END$$

DROP PROCEDURE IF EXISTS spCheckEmpClockInEarlyOrApp$$
CREATE PROCEDURE spCheckEmpClockInEarlyOrApp(IN p_EmpId INT, IN p_AttDate DATE)
BEGIN
  CALL spCheckEmpFlagOrApp(p_EmpId, p_AttDate, 7);
END$$

DROP PROCEDURE IF EXISTS spCheckEmpClockOutLateOrAPP$$
CREATE PROCEDURE spCheckEmpClockOutLateOrAPP(IN p_EmpId INT, IN p_AttDate DATE)
BEGIN
  CALL spCheckEmpFlagOrApp(p_EmpId, p_AttDate, 9);
END$$

DROP PROCEDURE IF EXISTS spCheckPresentWOShiftorApp$$
CREATE PROCEDURE spCheckPresentWOShiftorApp(IN p_EmpId INT, IN p_AttDate DATE)
BEGIN
  CALL spCheckEmpFlagOrApp(p_EmpId, p_AttDate, 11);
END$$

-- =============================================================================== approvers and employee (9, 10)

-- GetNotiAprrovalEmpIds (called by name, @EmpId BIGINT): the active employees holding the approver
-- designation of a rule for the employee's designation (rule Branch_Id NULL or the employee's branch).
DROP PROCEDURE IF EXISTS spGetNotiAprrovalEmpIds$$
CREATE PROCEDURE spGetNotiAprrovalEmpIds(IN p_EmpId BIGINT)
BEGIN
  SELECT DISTINCT a.Id AS Emp_Id, IFNULL(a.Designation_Id, 0) AS Designation_Id, a.Email
    FROM tblEmployee e
    JOIN tblNotiApprovalRule r
      ON r.IsDefault = 0
     AND r.Designation_Id = e.Designation_Id
     AND (r.Branch_Id IS NULL OR r.Branch_Id = e.Branch_Id)
    JOIN tblEmployee a
      ON a.Designation_Id = r.AppDesignation_Id
     AND a.IsActive = 1
   WHERE e.Id = p_EmpId
   ORDER BY a.Id;
END$$

-- GetDefaultNotiAppRuleEmpIds (called by name): the same from the default rules (IsDefault = 1), used
-- when the employee has no rule of its own.
DROP PROCEDURE IF EXISTS spGetDefaultNotiAppRuleEmpIds$$
CREATE PROCEDURE spGetDefaultNotiAppRuleEmpIds(IN p_EmpId BIGINT)
BEGIN
  SELECT DISTINCT a.Id AS Emp_Id, IFNULL(a.Designation_Id, 0) AS Designation_Id, a.Email
    FROM tblEmployee e
    JOIN tblNotiApprovalRule r
      ON r.IsDefault = 1
     AND (r.Designation_Id IS NULL OR r.Designation_Id = e.Designation_Id)
     AND (r.Branch_Id IS NULL OR r.Branch_Id = e.Branch_Id)
    JOIN tblEmployee a
      ON a.Designation_Id = r.AppDesignation_Id
     AND a.IsActive = 1
   WHERE e.Id = p_EmpId
   ORDER BY a.Id;
END$$

-- GetEmpDesigId (called by name, scalar): 0 when the employee has no designation.
DROP PROCEDURE IF EXISTS GetEmpDesigId$$
CREATE PROCEDURE GetEmpDesigId(IN p_EmpId BIGINT)
BEGIN
  SELECT IFNULL(e.Designation_Id, 0) AS Designation_Id FROM tblEmployee e WHERE e.Id = p_EmpId;
END$$

-- GetEmpDetails (called by name): the employee with its home branch.
DROP PROCEDURE IF EXISTS spGetEmpDetails$$
CREATE PROCEDURE spGetEmpDetails(IN p_EmpId BIGINT)
BEGIN
  SELECT e.Id, e.Emp_Code, e.FirstName, e.LastName, e.Branch_Id,
         IFNULL(b.Branch_Code, '') AS Branch_Code, IFNULL(b.Branch_Name, '') AS Branch_Name
    FROM tblEmployee e
    LEFT JOIN tblBranch b ON b.Id = e.Branch_Id
   WHERE e.Id = p_EmpId;
END$$

-- GetEmpDOB (scalar): 1900-01-01 stands for a missing date of birth.
DROP PROCEDURE IF EXISTS spGetEmpDOB$$
CREATE PROCEDURE spGetEmpDOB(IN p_EmpId INT)
BEGIN
  SELECT CAST(IFNULL(e.DOB, '1900-01-01') AS DATETIME) AS DOB FROM tblEmployee e WHERE e.Id = p_EmpId;
END$$

-- StoreProcessEmployee / DeleteProcessEmployee: marks an employee as being processed for a date.
DROP PROCEDURE IF EXISTS spStoreProcessEmployee$$
CREATE PROCEDURE spStoreProcessEmployee(IN p_EmpId INT, IN p_ProcessDate DATE)
BEGIN
  IF NOT EXISTS (SELECT 1 FROM tblProcessEmployee WHERE Emp_Id = p_EmpId AND ProcessDate = p_ProcessDate) THEN
    INSERT INTO tblProcessEmployee (Emp_Id, ProcessDate) VALUES (p_EmpId, p_ProcessDate);
  END IF;
END$$

DROP PROCEDURE IF EXISTS spDeleteProcessEmployee$$
CREATE PROCEDURE spDeleteProcessEmployee(IN p_EmpId INT, IN p_ProcessDate DATE)
BEGIN
  DELETE FROM tblProcessEmployee WHERE Emp_Id = p_EmpId AND ProcessDate = p_ProcessDate;
END$$

-- =============================================================================== shifts and job roles

-- GetEmployeeShiftPerDate: any row means a shift is allocated to the employee on the date.
DROP PROCEDURE IF EXISTS spGetEmployeeShiftByDate$$
CREATE PROCEDURE spGetEmployeeShiftByDate(IN p_EmpId INT, IN p_ShiftDate DATE)
BEGIN
  SELECT sa.Emp_Id, sa.Shift_Id, sa.StartDate, sa.EndDate
    FROM tblShiftAllocation sa
   WHERE sa.Emp_Id = p_EmpId
     AND p_ShiftDate BETWEEN sa.StartDate AND sa.EndDate
   ORDER BY sa.Id;
END$$

-- CheckEmpShiftPlusDay (scalar): 1 when the shift allocated to the employee on the date ends the next
-- day, else 0.
DROP PROCEDURE IF EXISTS CheckEmpShiftPlusDay$$
CREATE PROCEDURE CheckEmpShiftPlusDay(IN p_EmpId INT, IN p_ShiftDate DATE)
BEGIN
  SELECT IFNULL((SELECT MAX(s.PlusDay)
                   FROM tblShiftAllocation sa
                   JOIN tblShift s ON s.Id = sa.Shift_Id
                  WHERE sa.Emp_Id = p_EmpId
                    AND p_ShiftDate BETWEEN sa.StartDate AND sa.EndDate), 0) AS PlusDay;
END$$

-- GetEmpShiftByEmpId: the shift allocated to the employee on the date (latest allocation last).
DROP PROCEDURE IF EXISTS spGetEmpShiftByEmpId$$
CREATE PROCEDURE spGetEmpShiftByEmpId(IN p_EmpId INT, IN p_ShiftDate DATE)
BEGIN
  SELECT sa.Emp_Id AS Emp_id, sa.Shift_Id AS Shift_id, sa.StartDate AS Frm_Date, s.PlusDay AS Plus_Day,
         s.InTime, s.OutTime
    FROM tblShiftAllocation sa
    JOIN tblShift s ON s.Id = sa.Shift_Id
   WHERE sa.Emp_Id = p_EmpId
     AND p_ShiftDate BETWEEN sa.StartDate AND sa.EndDate
   ORDER BY sa.Id;
END$$

-- GetJobRoleEmpIdShId: the job role of the employee's allocation of that shift on the date (the
-- employee's own job role when the allocation names none, or when no allocation matches), with the
-- role's IgnoreBreak flag.
DROP PROCEDURE IF EXISTS spGetJobRoleEmpIdShId$$
CREATE PROCEDURE spGetJobRoleEmpIdShId(IN p_EmpId INT, IN p_ShiftId INT, IN p_ShiftDate DATE)
BEGIN
  IF EXISTS (SELECT 1 FROM tblShiftAllocation sa
              WHERE sa.Emp_Id = p_EmpId AND sa.Shift_Id = p_ShiftId
                AND p_ShiftDate BETWEEN sa.StartDate AND sa.EndDate) THEN
    SELECT IFNULL(COALESCE(sa.JobRole_Id, e.JobRole_Id), 0) AS JobRoleId,
           IFNULL(jr.IgnoreBreak, 0)                        AS IgnoreBreak
      FROM tblShiftAllocation sa
      LEFT JOIN tblEmployee e ON e.Id = sa.Emp_Id
      LEFT JOIN tblJobRole jr ON jr.Id = COALESCE(sa.JobRole_Id, e.JobRole_Id)
     WHERE sa.Emp_Id = p_EmpId AND sa.Shift_Id = p_ShiftId
       AND p_ShiftDate BETWEEN sa.StartDate AND sa.EndDate
     ORDER BY sa.Id;
  ELSE
    SELECT IFNULL(e.JobRole_Id, 0) AS JobRoleId, IFNULL(jr.IgnoreBreak, 0) AS IgnoreBreak
      FROM tblEmployee e
      LEFT JOIN tblJobRole jr ON jr.Id = e.JobRole_Id
     WHERE e.Id = p_EmpId;
  END IF;
END$$

-- GetEmpIgnoreBreak: the employee's own job role and ignore-break flag.
DROP PROCEDURE IF EXISTS spGetEmpIgnoreBreak$$
CREATE PROCEDURE spGetEmpIgnoreBreak(IN p_EmpId INT)
BEGIN
  SELECT IFNULL(e.JobRole_Id, 0) AS JobRoleId, e.IgnoreBreak
    FROM tblEmployee e
   WHERE e.Id = p_EmpId;
END$$

-- GetMBreakmin (scalar): the shift's manual break minutes.
DROP PROCEDURE IF EXISTS spGetMBreakmin$$
CREATE PROCEDURE spGetMBreakmin(IN p_EmpId INT, IN p_ShiftId INT, IN p_ProcessDate DATETIME)
BEGIN
  SELECT IFNULL((SELECT s.MBreakMin FROM tblShift s WHERE s.Id = p_ShiftId), 0) AS MBreakMin;
END$$

-- GetBranchShiftId (called by name, scalar): the branch's default shift, 0 when none.
DROP PROCEDURE IF EXISTS spGetBranchShiftId$$
CREATE PROCEDURE spGetBranchShiftId(IN p_BranchId BIGINT)
BEGIN
  SELECT IFNULL(b.BranchShift_Id, 0) AS ShiftId FROM tblBranch b WHERE b.Id = p_BranchId;
END$$

-- GetUnPaidBreak: every break rule with its age band (no age group: every age).
DROP PROCEDURE IF EXISTS spGetBreakRulesWithAgeGroup$$
CREATE PROCEDURE spGetBreakRulesWithAgeGroup()
BEGIN
  SELECT br.id AS Id,
         IFNULL(br.AgeId, 0)  AS AgeId,
         IFNULL(ag.FromAge, 0)  AS FromAge,
         IFNULL(ag.ToAge, 200)  AS ToAge,
         br.FromEmpHourWork, br.ToEmpHourWork, br.Paid, br.UnPaid
    FROM tblBreakRule br
    LEFT JOIN tblAgeGroup ag ON ag.Id = br.AgeId
   ORDER BY br.id;
END$$

-- =============================================================================== settings (11, 12)

DROP PROCEDURE IF EXISTS spGetHolidayShowFlag$$
CREATE PROCEDURE spGetHolidayShowFlag()
BEGIN
  SELECT HolidayShowFlag FROM tblAccountSettings ORDER BY Id LIMIT 1;
END$$

DROP PROCEDURE IF EXISTS spGetMBreakFlag$$
CREATE PROCEDURE spGetMBreakFlag()
BEGIN
  SELECT MBreakFlag FROM tblAccountSettings ORDER BY Id LIMIT 1;
END$$

DROP PROCEDURE IF EXISTS spGetIgnoreCount$$
CREATE PROCEDURE spGetIgnoreCount()
BEGIN
  SELECT IgnoreCount FROM tblAccountSettings ORDER BY Id LIMIT 1;
END$$

DROP PROCEDURE IF EXISTS spGetBranchPWOSFlag$$
CREATE PROCEDURE spGetBranchPWOSFlag(IN p_BranchId INT)
BEGIN
  SELECT b.PWOSFlag FROM tblBranch b WHERE b.Id = p_BranchId;
END$$

-- GetTimezoneByBranchId (scalar): the branch's time zone id, 0 when none.
DROP PROCEDURE IF EXISTS spGetTimezoneByBranchId$$
CREATE PROCEDURE spGetTimezoneByBranchId(IN p_BranchId INT)
BEGIN
  SELECT IFNULL(b.TimeZone_Id, 0) AS TimeZone_Id FROM tblBranch b WHERE b.Id = p_BranchId;
END$$

DROP PROCEDURE IF EXISTS spGetTimeZoneById$$
CREATE PROCEDURE spGetTimeZoneById(IN p_TZId INT)
BEGIN
  SELECT tz.TimeZones, tz.TimeZonesId FROM tblTimeZone tz WHERE tz.TimeZonesId = p_TZId;
END$$

-- GetLeaveCalcLog: the leave's calculation log rows that have a date range.
DROP PROCEDURE IF EXISTS spGetLeaveCalcLog$$
CREATE PROCEDURE spGetLeaveCalcLog(IN p_LeaveId INT)
BEGIN
  SELECT l.Leave_Id, l.Calc_Status, l.Old_Value, l.New_Value, l.FromDate, l.ToDate
    FROM tblLeaveCalcLog l
   WHERE l.Leave_Id = p_LeaveId
     AND l.FromDate IS NOT NULL
     AND l.ToDate IS NOT NULL
   ORDER BY l.Id;
END$$

-- =============================================================================== (b) the larger program's classes

-- ErrorHandlerClass.GetErrorMessage (the message is cut to what the TEXT column holds).
DROP PROCEDURE IF EXISTS spInsertErrorLog$$
CREATE PROCEDURE spInsertErrorLog(IN p_AccountId INT, IN p_Message LONGTEXT, IN p_LoggedOn DATETIME)
BEGIN
  INSERT INTO tblErrorLog (AccountId, Message, LoggedOn)
  VALUES (IFNULL(p_AccountId, 0), LEFT(p_Message, 16000), IFNULL(p_LoggedOn, NOW()));
END$$

-- clsComman.GetActionURL (scalar): the page address of a URL type; no row when none.
DROP PROCEDURE IF EXISTS spGetActionURL$$
CREATE PROCEDURE spGetActionURL(IN p_URLType VARCHAR(100))
BEGIN
  SELECT u.URL FROM tblActionURL u WHERE u.URLType = p_URLType;
END$$

-- Notification.AddNotifications (@URL, @Message, @REmpId, @EmpId, @NotiType, @Module, @RefId, @CreatedOn).
DROP PROCEDURE IF EXISTS spAddNotifications$$
CREATE PROCEDURE spAddNotifications(IN p_URL VARCHAR(1000), IN p_Message LONGTEXT, IN p_REmpId INT, IN p_EmpId INT,
                                    IN p_NotiType INT, IN p_Module VARCHAR(100), IN p_RefId VARCHAR(50), IN p_CreatedOn DATETIME)
BEGIN
  INSERT INTO tblNotification (URL, Message, REmpId, EmpId, NotiType, Module, RefId, CreatedOn)
  VALUES (IFNULL(p_URL, ''), p_Message, p_REmpId, p_EmpId, p_NotiType, IFNULL(p_Module, ''),
          CAST(IFNULL(NULLIF(TRIM(p_RefId), ''), '0') AS SIGNED), p_CreatedOn);
END$$

-- Notification.GetNotiId (scalar): the id of the latest notification matching every argument.
DROP PROCEDURE IF EXISTS spGetNotiId$$
CREATE PROCEDURE spGetNotiId(IN p_URL VARCHAR(1000), IN p_Message LONGTEXT, IN p_REmpId INT, IN p_EmpId INT,
                             IN p_NotiType INT, IN p_Module VARCHAR(100), IN p_RefId VARCHAR(50), IN p_CreatedOn DATETIME)
BEGIN
  SELECT n.Id
    FROM tblNotification n
   WHERE n.URL = IFNULL(p_URL, '')
     AND n.Message <=> p_Message
     AND n.REmpId = p_REmpId
     AND n.EmpId = p_EmpId
     AND n.NotiType = p_NotiType
     AND n.Module = IFNULL(p_Module, '')
     AND n.RefId = CAST(IFNULL(NULLIF(TRIM(p_RefId), ''), '0') AS SIGNED)
     AND n.CreatedOn <=> p_CreatedOn
   ORDER BY n.Id DESC
   LIMIT 1;
END$$

-- Employee.GetEmployeeRegionWise: active employees of the region (their own region, else their
-- branch's).
DROP PROCEDURE IF EXISTS spGetEmployeeRegionWise$$
CREATE PROCEDURE spGetEmployeeRegionWise(IN p_RegionId INT)
BEGIN
  SELECT e.Id AS EmpId, e.Branch_Id AS BranchId
    FROM tblEmployee e
    LEFT JOIN tblBranch b ON b.Id = e.Branch_Id
   WHERE COALESCE(e.Region_Id, b.Region_Id) = p_RegionId
     AND e.IsActive = 1
   ORDER BY e.Id;
END$$

-- Employee.EmployeePopulateXML: active employees (EmpId first) of the branches listed as
-- <Branch><id>3</id>...</Branch>.
DROP PROCEDURE IF EXISTS spEmployeePopulateXML$$
CREATE PROCEDURE spEmployeePopulateXML(IN p_BranchXml LONGTEXT)
BEGIN
  DECLARE v_ids LONGTEXT;
  SET v_ids = REPLACE(TRIM(ExtractValue(p_BranchXml, '//id')), ' ', ',');
  SELECT e.Id AS EmpId, e.Emp_Code, e.FirstName, e.LastName, e.Branch_Id AS BranchId
    FROM tblEmployee e
   WHERE FIND_IN_SET(CAST(e.Branch_Id AS CHAR), v_ids) > 0
     AND e.IsActive = 1
   ORDER BY e.Id;
END$$

-- Leave.GetYearStartDetails (scalar): the start of the current leave year (the latest start not after
-- today); no row when none is set.
DROP PROCEDURE IF EXISTS spGetYearStartDetails$$
CREATE PROCEDURE spGetYearStartDetails()
BEGIN
  SELECT CAST(y.StartDate AS DATETIME) AS StartDate
    FROM tblLeaveYearStart y
   WHERE y.StartDate <= CURDATE()
   ORDER BY y.StartDate DESC, y.Id DESC
   LIMIT 1;
END$$

-- HolidayHours.GetRegionELPByBranch: the earned-leave setting in force for the branch's region (the
-- latest one starting on or before today).
DROP PROCEDURE IF EXISTS spGetRegionELPByBranch$$
CREATE PROCEDURE spGetRegionELPByBranch(IN p_BranchId INT)
BEGIN
  SELECT r.EarnLeavePersentage, r.WorkingHours, r.FromDate
    FROM tblBranch b
    JOIN tblRegionEarnLeave r ON r.Region_Id = b.Region_Id
   WHERE b.Id = p_BranchId
     AND r.FromDate <= CURDATE()
   ORDER BY r.FromDate DESC, r.Id DESC
   LIMIT 1;
END$$

-- Shift.GetShiftInfo: the shift's row.
DROP PROCEDURE IF EXISTS spGetShiftInfo$$
CREATE PROCEDURE spGetShiftInfo(IN p_ShiftId INT)
BEGIN
  SELECT s.Id AS id, s.Name, s.InTime, s.OutTime, s.PlusDay, s.Branch_Id
    FROM tblShift s
   WHERE s.Id = p_ShiftId;
END$$

-- JobRoles.CheckJobroleHHAllowByEmpId (scalar): 1 when the employee's job role earns holiday hours.
DROP PROCEDURE IF EXISTS spCheckJobroleHHAllowByEmpId$$
CREATE PROCEDURE spCheckJobroleHHAllowByEmpId(IN p_EmpId INT)
BEGIN
  SELECT IF(IFNULL((SELECT jr.HHAllowed
                      FROM tblEmployee e
                      JOIN tblJobRole jr ON jr.Id = e.JobRole_Id
                     WHERE e.Id = p_EmpId), 0) <> 0, 1, 0) AS HHAllowed;
END$$

DELIMITER ;
