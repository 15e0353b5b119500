-- Procedures called by FENROTODataHelper.vb, .AttendanceRegister.vb, .ShiftsAndTimeLogs.vb and
-- .TimeRecords.vb (group A).
-- Each takes its arguments in the order and form the VB text sends them (quoted numbers,
-- 'yyyy-MM-dd' / 'yyyy/MM/dd' dates, 'yyyy-MM-dd HH:mm:ss' times).
-- Time records: ChangeStatus_Id 3 and 4 mark stale rows (reset before re-store) that are no
-- longer read as current; 8 marks a row deleted by a user (see 01_tables.sql).
-- Time-log windows are inclusive at both ends. VerifyMode: FP, PWD, HW.

DELIMITER $$

-- ============================================================ branch settings and timestamps

-- Start date for processing a branch: its last processed timestamp, else its creation time,
-- else 1900-01-01 (the callers' "none" value).
DROP PROCEDURE IF EXISTS spSetProcessStartDate$$
CREATE PROCEDURE spSetProcessStartDate(IN pBranchId INT)
BEGIN
  SELECT COALESCE(
           (SELECT COALESCE(LastProcessedTimeStamp, CreatedTS) FROM tblBranch WHERE Id = pBranchId),
           CAST('1900-01-01 00:00:00' AS DATETIME)) AS StartDate;
END$$

DROP PROCEDURE IF EXISTS spGetBranchLastDownloadTimeStamp$$
CREATE PROCEDURE spGetBranchLastDownloadTimeStamp(IN pBranchId INT)
BEGIN
  SELECT COALESCE((SELECT LastDownloadTimeStamp FROM tblBranch WHERE Id = pBranchId),
                  CAST('1900-01-01 00:00:00' AS DATETIME)) AS LastDownloadTimeStamp;
END$$

DROP PROCEDURE IF EXISTS spGetBranchLastProcessTimeStamp$$
CREATE PROCEDURE spGetBranchLastProcessTimeStamp(IN pBranchId INT)
BEGIN
  SELECT COALESCE((SELECT LastProcessedTimeStamp FROM tblBranch WHERE Id = pBranchId),
                  CAST('1900-01-01 00:00:00' AS DATETIME)) AS LastProcessedTimeStamp;
END$$

DROP PROCEDURE IF EXISTS spGetBranchCreatedTS$$
CREATE PROCEDURE spGetBranchCreatedTS(IN pBranchId INT)
BEGIN
  SELECT COALESCE((SELECT CreatedTS FROM tblBranch WHERE Id = pBranchId),
                  CAST('1900-01-01 00:00:00' AS DATETIME)) AS CreatedTS;
END$$

DROP PROCEDURE IF EXISTS spGetVisibilityHours$$
CREATE PROCEDURE spGetVisibilityHours(IN pBranchId INT)
BEGIN
  SELECT VisibilityHours FROM tblBranch WHERE Id = pBranchId;
END$$

-- Weekly offs of the branch as one digit per day (Sunday = 1 .. Saturday = 7), e.g. '17'.
DROP PROCEDURE IF EXISTS spCheckWeekHoliday$$
CREATE PROCEDURE spCheckWeekHoliday(IN pBranchId INT)
BEGIN
  SELECT WeekHoliday AS WeekDay FROM tblBranch WHERE Id = pBranchId;
END$$

-- Earned-leave system of the branch in force on the date; the latest period comes last
-- (the caller keeps the last row).
DROP PROCEDURE IF EXISTS spGetEarnLeaveSysByBrId$$
CREATE PROCEDURE spGetEarnLeaveSysByBrId(IN pBranchId INT, IN pDate DATE)
BEGIN
  SELECT EarnLeave_Percentage, Working_Hour
    FROM tblEarnLeaveSystem
   WHERE Branch_Id = pBranchId
     AND FromDate <= pDate
     AND (ToDate IS NULL OR ToDate >= pDate)
   ORDER BY FromDate, Id;
END$$

DROP PROCEDURE IF EXISTS spGetSystemParams$$
CREATE PROCEDURE spGetSystemParams()
BEGIN
  SELECT InSlot, OutSlot, InSlotMins_Rounding, OutSlotMins_Rounding
    FROM tblSystemParams ORDER BY Id;
END$$

-- ============================================================ employees

DROP PROCEDURE IF EXISTS spGetBranchIdByEmpId$$
CREATE PROCEDURE spGetBranchIdByEmpId(IN pEmpId INT)
BEGIN
  SELECT Branch_Id FROM tblEmployee WHERE Id = pEmpId;
END$$

-- Transfers of the employee into the branch between the two dates, latest first
-- (the caller takes the first row's date as the day processing starts at this branch).
DROP PROCEDURE IF EXISTS spGetEmpTransferDetailsAll$$
CREATE PROCEDURE spGetEmpTransferDetailsAll(IN pEmpId INT, IN pBranchId INT, IN pFromDate DATE, IN pToDate DATE)
BEGIN
  SELECT EmpId, Transfer_Date, Old_BranchId, New_BranchId
    FROM tblEmpTransfer
   WHERE EmpId = pEmpId
     AND New_BranchId = pBranchId
     AND Transfer_Date BETWEEN pFromDate AND pToDate
   ORDER BY Transfer_Date DESC, Id DESC;
END$$

-- The branches the employee has current time records at on the date.
DROP PROCEDURE IF EXISTS spGetEmpAuxBrByTR$$
CREATE PROCEDURE spGetEmpAuxBrByTR(IN pEmpId INT, IN pDate DATE)
BEGIN
  SELECT DISTINCT Employee_id, Branch_ID AS Branch_id
    FROM tblTimeRecord
   WHERE Employee_id = pEmpId
     AND Date = pDate
     AND ChangeStatus_Id NOT IN (3, 4)
   ORDER BY Branch_ID;
END$$

-- Earned-leave balance.
DROP PROCEDURE IF EXISTS SpGetEmployeeEarnLeaveData$$
CREATE PROCEDURE SpGetEmployeeEarnLeaveData(IN pEmpId INT)
BEGIN
  SELECT Emp_Id, TotalEarns_Hours, TotalConEarn_Hours
    FROM tblEmpEarnLeave WHERE Emp_Id = pEmpId;
END$$

DROP PROCEDURE IF EXISTS spUpdateEmployeeEarnLeave$$
CREATE PROCEDURE spUpdateEmployeeEarnLeave(IN pEmpId INT, IN pHours DOUBLE)
BEGIN
  UPDATE tblEmpEarnLeave SET TotalEarns_Hours = pHours, UpdatedOn = NOW() WHERE Emp_Id = pEmpId;
END$$

DROP PROCEDURE IF EXISTS spUpdateEmpConEL$$
CREATE PROCEDURE spUpdateEmpConEL(IN pEmpId INT, IN pHours DOUBLE)
BEGIN
  UPDATE tblEmpEarnLeave SET TotalConEarn_Hours = pHours, UpdatedOn = NOW() WHERE Emp_Id = pEmpId;
END$$

-- ============================================================ leave and holidays

-- Approved leave covering the date (any row means leave).
DROP PROCEDURE IF EXISTS spGetActiveLeave$$
CREATE PROCEDURE spGetActiveLeave(IN pDate DATE, IN pEmpId INT)
BEGIN
  SELECT Employee_id, Leave_id
    FROM tblLeaveApplication
   WHERE Employee_id = pEmpId
     AND Status = 1
     AND pDate BETWEEN FromDate AND ToDate
   ORDER BY Id;
END$$

-- Approved earned leave covering the date.
DROP PROCEDURE IF EXISTS spGetActiveEarnLeave$$
CREATE PROCEDURE spGetActiveEarnLeave(IN pDate DATE, IN pEmpId INT)
BEGIN
  SELECT a.Employee_id, a.Leave_id
    FROM tblLeaveApplication a
    JOIN tblLeaveType t ON t.Id = a.Leave_id
   WHERE a.Employee_id = pEmpId
     AND a.Status = 1
     AND t.IsEarnLeave = 1
     AND pDate BETWEEN a.FromDate AND a.ToDate
   ORDER BY a.Id;
END$$

-- A holiday of the employee's branch and region on the date (any row means holiday).
DROP PROCEDURE IF EXISTS spCheckHoliday$$
CREATE PROCEDURE spCheckHoliday(IN pDate DATE, IN pEmpId INT)
BEGIN
  SELECT h.Id, h.HolidayDate, h.Name
    FROM tblHoliday h
    JOIN tblEmployee e ON e.Id = pEmpId
    LEFT JOIN tblBranch b ON b.Id = e.Branch_Id
   WHERE h.HolidayDate = pDate
     AND (h.Branch_Id IS NULL OR h.Branch_Id = e.Branch_Id)
     AND (h.Region_Id IS NULL OR h.Region_Id = COALESCE(e.Region_Id, b.Region_Id));
END$$

-- ============================================================ shifts

-- Shift allocations of the employee that overlap the date range.
DROP PROCEDURE IF EXISTS spGetAllocatedShiftsForProcess$$
CREATE PROCEDURE spGetAllocatedShiftsForProcess(IN pEmpId INT, IN pFromDate DATE, IN pToDate DATE)
BEGIN
  SELECT a.Emp_Id, a.Shift_Id AS Shift_id, a.StartDate, a.EndDate,
         s.InTime, s.OutTime, s.PlusDay, s.Name
    FROM tblShiftAllocation a
    JOIN tblShift s ON s.Id = a.Shift_Id
   WHERE a.Emp_Id = pEmpId
     AND a.StartDate <= pToDate
     AND a.EndDate >= pFromDate
   ORDER BY a.StartDate, s.InTime, a.Id;
END$$

-- The same, limited to allocations at the branch (an allocation without a branch belongs to
-- the employee's own branch).
DROP PROCEDURE IF EXISTS spGetEmpShiftsBranch$$
CREATE PROCEDURE spGetEmpShiftsBranch(IN pEmpId INT, IN pFromDate DATE, IN pToDate DATE, IN pBranchId INT)
BEGIN
  SELECT a.Emp_Id, a.Shift_Id AS Shift_id, a.StartDate, a.EndDate,
         s.InTime, s.OutTime, s.PlusDay, s.Name
    FROM tblShiftAllocation a
    JOIN tblShift s ON s.Id = a.Shift_Id
    JOIN tblEmployee e ON e.Id = a.Emp_Id
   WHERE a.Emp_Id = pEmpId
     AND a.StartDate <= pToDate
     AND a.EndDate >= pFromDate
     AND COALESCE(a.Branch_Id, e.Branch_Id) = pBranchId
   ORDER BY a.StartDate, s.InTime, a.Id;
END$$

-- Any row: the employee has a shift allocated on the date.
DROP PROCEDURE IF EXISTS spCheckValidShift$$
CREATE PROCEDURE spCheckValidShift(IN pEmpId INT, IN pDate DATE)
BEGIN
  SELECT a.Id, a.Shift_Id
    FROM tblShiftAllocation a
   WHERE a.Emp_Id = pEmpId
     AND pDate BETWEEN a.StartDate AND a.EndDate;
END$$

-- The employee's default shift: his own, else his branch's.
DROP PROCEDURE IF EXISTS spGetDefaultShiftListByPattern$$
CREATE PROCEDURE spGetDefaultShiftListByPattern(IN pEmpId INT)
BEGIN
  SELECT s.Id AS id, s.InTime, s.OutTime, s.PlusDay
    FROM tblEmployee e
    LEFT JOIN tblBranch b ON b.Id = e.Branch_Id
    JOIN tblShift s ON s.Id = COALESCE(e.DefaultShift_Id, b.BranchShift_Id)
   WHERE e.Id = pEmpId;
END$$

-- The branch's variable (work-pattern) shifts.
DROP PROCEDURE IF EXISTS spGetBranchWPShift$$
CREATE PROCEDURE spGetBranchWPShift(IN pBranchId INT)
BEGIN
  SELECT Id AS id, InTime, OutTime, PlusDay
    FROM tblShift
   WHERE Branch_Id = pBranchId AND IsWPShift = 1
   ORDER BY InTime, Id;
END$$

-- The branch's shift for a weekday (English day name, as "dddd" gives it).
DROP PROCEDURE IF EXISTS spGetBranchDayShift$$
CREATE PROCEDURE spGetBranchDayShift(IN pBranchId INT, IN pDayName VARCHAR(20))
BEGIN
  SELECT s.Id AS ShiftId, s.InTime, s.OutTime, s.PlusDay
    FROM tblBranchDayShift d
    JOIN tblShift s ON s.Id = d.Shift_Id
   WHERE d.Branch_Id = pBranchId AND d.DayName = pDayName
   ORDER BY s.InTime, s.Id;
END$$

-- ============================================================ punches
-- Every reader returns TimeStamp in time order. Plain readers take every VerifyMode;
-- FPPWD readers FP and PWD only.

-- The punch reader behind every punch-log procedure: punches in the window (both ends included), of the
-- employee or of the device user id (DUID), at the branch when one is given, of the verify modes listed
-- ('FP,PWD', ...) when a list is given.
DROP PROCEDURE IF EXISTS spReadPunches$$
CREATE PROCEDURE spReadPunches(IN pEmpId INT, IN pDUID INT, IN pBranchId INT, IN pFrom DATETIME, IN pTo DATETIME,
                               IN pModes VARCHAR(20))
BEGIN
  SELECT TimeStamp FROM tblAttendanceLog
   WHERE (pEmpId IS NULL OR Emp_Id = pEmpId) AND (pDUID IS NULL OR DUID = pDUID)
     AND (pBranchId IS NULL OR Branch_Id = pBranchId)
     AND TimeStamp BETWEEN pFrom AND pTo
     AND (pModes IS NULL OR FIND_IN_SET(VerifyMode, pModes) > 0)
   ORDER BY TimeStamp, Id;
END$$

DROP PROCEDURE IF EXISTS spGetEmpAttLogByDate$$
CREATE PROCEDURE spGetEmpAttLogByDate(IN pEmpId INT, IN pFrom DATETIME, IN pTo DATETIME)
BEGIN
  CALL spReadPunches(pEmpId, NULL, NULL, pFrom, pTo, NULL);
END$$

DROP PROCEDURE IF EXISTS spGetEmpAttLogByDateFPPWD$$
CREATE PROCEDURE spGetEmpAttLogByDateFPPWD(IN pEmpId INT, IN pFrom DATETIME, IN pTo DATETIME)
BEGIN
  CALL spReadPunches(pEmpId, NULL, NULL, pFrom, pTo, 'FP,PWD');
END$$

DROP PROCEDURE IF EXISTS spGetEmpAttLogLastTr$$
CREATE PROCEDURE spGetEmpAttLogLastTr(IN pEmpId INT, IN pFrom DATETIME, IN pTo DATETIME)
BEGIN
  CALL spReadPunches(pEmpId, NULL, NULL, pFrom, pTo, NULL);
END$$

DROP PROCEDURE IF EXISTS spGetEmpAttLogFPPWDLastTr$$
CREATE PROCEDURE spGetEmpAttLogFPPWDLastTr(IN pEmpId INT, IN pFrom DATETIME, IN pTo DATETIME)
BEGIN
  CALL spReadPunches(pEmpId, NULL, NULL, pFrom, pTo, 'FP,PWD');
END$$

-- Punches of the employee at one branch.
DROP PROCEDURE IF EXISTS spGetEmpAttLogForTra$$
CREATE PROCEDURE spGetEmpAttLogForTra(IN pEmpId INT, IN pFrom DATETIME, IN pTo DATETIME, IN pBranchId INT)
BEGIN
  CALL spReadPunches(pEmpId, NULL, pBranchId, pFrom, pTo, NULL);
END$$

DROP PROCEDURE IF EXISTS spGetEmpAttLogForTraFPPWD$$
CREATE PROCEDURE spGetEmpAttLogForTraFPPWD(IN pEmpId INT, IN pFrom DATETIME, IN pTo DATETIME, IN pBranchId INT)
BEGIN
  CALL spReadPunches(pEmpId, NULL, pBranchId, pFrom, pTo, 'FP,PWD');
END$$

-- Punches at an aux branch, by the employee's user id on that branch's devices (DUID).
DROP PROCEDURE IF EXISTS spGetTimeLogForAxBranch$$
CREATE PROCEDURE spGetTimeLogForAxBranch(IN pDUID INT, IN pFrom DATETIME, IN pTo DATETIME, IN pBranchId INT)
BEGIN
  CALL spReadPunches(NULL, pDUID, pBranchId, pFrom, pTo, NULL);
END$$

DROP PROCEDURE IF EXISTS spGetTimeLogForAxBranchFPPWD$$
CREATE PROCEDURE spGetTimeLogForAxBranchFPPWD(IN pDUID INT, IN pFrom DATETIME, IN pTo DATETIME, IN pBranchId INT)
BEGIN
  CALL spReadPunches(NULL, pDUID, pBranchId, pFrom, pTo, 'FP,PWD');
END$$

DROP PROCEDURE IF EXISTS spGetTimeLogForAxBranchLastTR$$
CREATE PROCEDURE spGetTimeLogForAxBranchLastTR(IN pDUID INT, IN pFrom DATETIME, IN pTo DATETIME, IN pBranchId INT)
BEGIN
  CALL spReadPunches(NULL, pDUID, pBranchId, pFrom, pTo, NULL);
END$$

DROP PROCEDURE IF EXISTS spGetTimeLogForAxBranchFPPWDLastTR$$
CREATE PROCEDURE spGetTimeLogForAxBranchFPPWDLastTR(IN pDUID INT, IN pFrom DATETIME, IN pTo DATETIME, IN pBranchId INT)
BEGIN
  CALL spReadPunches(NULL, pDUID, pBranchId, pFrom, pTo, 'FP,PWD');
END$$

-- ============================================================ attendance register

-- Stores the day's register row for the employee at the branch (the status is updated when
-- the row is already there).
DROP PROCEDURE IF EXISTS spInsertattendRegister$$
CREATE PROCEDURE spInsertattendRegister(IN pEmpId INT, IN pDate DATE, IN pStatus INT, IN pBranchId INT)
BEGIN
  IF EXISTS (SELECT 1 FROM tblAttendanceRegister
              WHERE Employee_ID = pEmpId AND Attendance_Date = pDate AND Branch_Id = pBranchId) THEN
    UPDATE tblAttendanceRegister SET AttStatus = pStatus
     WHERE Employee_ID = pEmpId AND Attendance_Date = pDate AND Branch_Id = pBranchId;
  ELSE
    INSERT INTO tblAttendanceRegister (Employee_ID, Attendance_Date, AttStatus, Branch_Id, IsAux)
    VALUES (pEmpId, pDate, pStatus, pBranchId, 0);
  END IF;
END$$

-- The same for a day worked at an aux branch.
DROP PROCEDURE IF EXISTS spInsertattendRegisterForAux$$
CREATE PROCEDURE spInsertattendRegisterForAux(IN pEmpId INT, IN pDate DATE, IN pStatus INT, IN pBranchId INT)
BEGIN
  IF EXISTS (SELECT 1 FROM tblAttendanceRegister
              WHERE Employee_ID = pEmpId AND Attendance_Date = pDate AND Branch_Id = pBranchId) THEN
    UPDATE tblAttendanceRegister SET AttStatus = pStatus, IsAux = 1
     WHERE Employee_ID = pEmpId AND Attendance_Date = pDate AND Branch_Id = pBranchId;
  ELSE
    INSERT INTO tblAttendanceRegister (Employee_ID, Attendance_Date, AttStatus, Branch_Id, IsAux)
    VALUES (pEmpId, pDate, pStatus, pBranchId, 1);
  END IF;
END$$

-- Register id by employee, date, status and branch (read right after the status was written).
DROP PROCEDURE IF EXISTS spgetRegAttId$$
CREATE PROCEDURE spgetRegAttId(IN pEmpId INT, IN pDate DATE, IN pStatus INT, IN pBranchId INT)
BEGIN
  SELECT id FROM tblAttendanceRegister
   WHERE Employee_ID = pEmpId AND Attendance_Date = pDate AND AttStatus = pStatus AND Branch_Id = pBranchId
   ORDER BY id
   LIMIT 1;
END$$

-- Register id by employee, date and branch; no row when there is none.
DROP PROCEDURE IF EXISTS spGetAttRegId$$
CREATE PROCEDURE spGetAttRegId(IN pEmpId INT, IN pDate DATE, IN pBranchId INT)
BEGIN
  SELECT id FROM tblAttendanceRegister
   WHERE Employee_ID = pEmpId AND Attendance_Date = pDate AND Branch_Id = pBranchId
   ORDER BY id
   LIMIT 1;
END$$

-- Register id by employee and date, whatever the branch (the home-branch row first).
DROP PROCEDURE IF EXISTS spGetAttRegIdByEIDDate$$
CREATE PROCEDURE spGetAttRegIdByEIDDate(IN pEmpId INT, IN pDate DATE)
BEGIN
  SELECT id FROM tblAttendanceRegister
   WHERE Employee_ID = pEmpId AND Attendance_Date = pDate
   ORDER BY IsAux, id
   LIMIT 1;
END$$

-- Sets the day's status of the employee at the branch.
DROP PROCEDURE IF EXISTS spUpdateAttendanceRegisterForProcess$$
CREATE PROCEDURE spUpdateAttendanceRegisterForProcess(IN pEmpId INT, IN pDate DATE, IN pStatus INT, IN pBranchId INT)
BEGIN
  UPDATE tblAttendanceRegister SET AttStatus = pStatus
   WHERE Employee_ID = pEmpId AND Attendance_Date = pDate AND Branch_Id = pBranchId;
END$$

-- Overwrites the status (and the branch) of the employee's row for the day: the branch's own
-- row when there is one, else the day's home-branch row moves to the branch.
DROP PROCEDURE IF EXISTS spUpdateAttendRegBranchStatus$$
CREATE PROCEDURE spUpdateAttendRegBranchStatus(IN pEmpId INT, IN pDate DATE, IN pStatus INT, IN pBranchId INT)
BEGIN
  IF EXISTS (SELECT 1 FROM tblAttendanceRegister
              WHERE Employee_ID = pEmpId AND Attendance_Date = pDate AND Branch_Id = pBranchId) THEN
    UPDATE tblAttendanceRegister SET AttStatus = pStatus
     WHERE Employee_ID = pEmpId AND Attendance_Date = pDate AND Branch_Id = pBranchId;
  ELSE
    UPDATE tblAttendanceRegister SET AttStatus = pStatus, Branch_Id = pBranchId
     WHERE Employee_ID = pEmpId AND Attendance_Date = pDate
     ORDER BY IsAux, id
     LIMIT 1;
  END IF;
END$$

-- Any row: the register row still has current, not deleted time records for the day.
DROP PROCEDURE IF EXISTS spCheckAttTMValid$$
CREATE PROCEDURE spCheckAttTMValid(IN pAttRegId INT, IN pEmpId INT, IN pDate DATE)
BEGIN
  SELECT id FROM tblTimeRecord
   WHERE AttReg_Id = pAttRegId
     AND Employee_id = pEmpId
     AND Date = pDate
     AND ChangeStatus_Id NOT IN (3, 4, 8);
END$$

-- ============================================================ time records

DROP PROCEDURE IF EXISTS spAddTimeRecord$$
CREATE PROCEDURE spAddTimeRecord(IN pEmpId INT, IN pAttRegId INT, IN pShiftId INT, IN pDate DATE,
                                 IN pInTime DATETIME, IN pOutTime DATETIME, IN pDefaulter INT,
                                 IN pApproved INT, IN pBranchId INT)
BEGIN
  INSERT INTO tblTimeRecord (Employee_id, AttReg_Id, Shift_id, Date, InTime, OutTime,
                             Defaulter, Approved, Remark, Valid_Entry, ChangeStatus_Id, Branch_ID)
  VALUES (pEmpId, pAttRegId, pShiftId, pDate, pInTime, pOutTime,
          pDefaulter, pApproved, '', 0, 0, pBranchId);
END$$

-- Stored by a reprocess run, with its change status (1 reprocess, 2 leave reprocess).
DROP PROCEDURE IF EXISTS spAddTimeRecordReprocess$$
CREATE PROCEDURE spAddTimeRecordReprocess(IN pEmpId INT, IN pAttRegId INT, IN pShiftId INT, IN pDate DATE,
                                          IN pInTime DATETIME, IN pOutTime DATETIME, IN pDefaulter INT,
                                          IN pApproved INT, IN pChgStatus INT, IN pBranchId INT)
BEGIN
  INSERT INTO tblTimeRecord (Employee_id, AttReg_Id, Shift_id, Date, InTime, OutTime,
                             Defaulter, Approved, Remark, Valid_Entry, ChangeStatus_Id, Branch_ID)
  VALUES (pEmpId, pAttRegId, pShiftId, pDate, pInTime, pOutTime,
          pDefaulter, pApproved, '', 0, pChgStatus, pBranchId);
END$$

-- Note the order: times first, record id last.
DROP PROCEDURE IF EXISTS spUpdateTM$$
CREATE PROCEDURE spUpdateTM(IN pInTime DATETIME, IN pOutTime DATETIME, IN pDefaulter INT,
                            IN pApproved INT, IN pTrId BIGINT)
BEGIN
  UPDATE tblTimeRecord
     SET InTime = pInTime, OutTime = pOutTime, Defaulter = pDefaulter, Approved = pApproved
   WHERE id = pTrId;
END$$

-- Gives the register row's records of the branch a change status (3: reset before re-store).
-- Rows deleted by a user (8) keep their status.
DROP PROCEDURE IF EXISTS spUpdateTimeRecordsByAttRegId$$
CREATE PROCEDURE spUpdateTimeRecordsByAttRegId(IN pAttRegId INT, IN pChgStatus INT, IN pBranchId INT)
BEGIN
  UPDATE tblTimeRecord SET ChangeStatus_Id = pChgStatus
   WHERE AttReg_Id = pAttRegId AND Branch_ID = pBranchId AND ChangeStatus_Id <> 8;
END$$

-- The same for every branch of the register row (3 on reprocess, 4 on leave reprocess).
DROP PROCEDURE IF EXISTS spUpdateTRStatusByAttId$$
CREATE PROCEDURE spUpdateTRStatusByAttId(IN pAttRegId INT, IN pChgStatus INT)
BEGIN
  UPDATE tblTimeRecord SET ChangeStatus_Id = pChgStatus
   WHERE AttReg_Id = pAttRegId AND ChangeStatus_Id <> 8;
END$$

DROP PROCEDURE IF EXISTS spUpdateTimeRecordReprocess$$
CREATE PROCEDURE spUpdateTimeRecordReprocess(IN pTrId INT, IN pValidEntry INT, IN pChgStatus INT)
BEGIN
  UPDATE tblTimeRecord SET Valid_Entry = pValidEntry, ChangeStatus_Id = pChgStatus
   WHERE id = pTrId;
END$$

DROP PROCEDURE IF EXISTS spUpdateTMRecStatusRemark$$
CREATE PROCEDURE spUpdateTMRecStatusRemark(IN pTrId INT, IN pValidEntry INT, IN pChgStatus INT, IN pRemark VARCHAR(500))
BEGIN
  UPDATE tblTimeRecord
     SET Valid_Entry = pValidEntry, ChangeStatus_Id = pChgStatus, Remark = COALESCE(pRemark, '')
   WHERE id = pTrId;
END$$

-- The employee's current records for the day (stale rows left out, user-deleted rows kept).
DROP PROCEDURE IF EXISTS spgetProcessedRecordsForProcess$$
CREATE PROCEDURE spgetProcessedRecordsForProcess(IN pEmpId INT, IN pDate DATE)
BEGIN
  SELECT id, Shift_id, Date, InTime, OutTime, Defaulter, Approved, Remark,
         Valid_Entry, ChangeStatus_Id, Branch_ID
    FROM tblTimeRecord
   WHERE Employee_id = pEmpId AND Date = pDate AND ChangeStatus_Id NOT IN (3, 4)
   ORDER BY InTime, id;
END$$

-- The same for one register row.
DROP PROCEDURE IF EXISTS spGetProcessedRecordsNew$$
CREATE PROCEDURE spGetProcessedRecordsNew(IN pEmpId INT, IN pDate DATE, IN pAttRegId INT)
BEGIN
  SELECT id, Shift_id, Date, InTime, OutTime, Defaulter, Approved, Remark,
         Valid_Entry, ChangeStatus_Id, Branch_ID
    FROM tblTimeRecord
   WHERE Employee_id = pEmpId AND Date = pDate AND AttReg_Id = pAttRegId
     AND ChangeStatus_Id NOT IN (3, 4)
   ORDER BY InTime, id;
END$$

-- The same for one branch.
DROP PROCEDURE IF EXISTS spGetProcessedRecordsByBranch$$
CREATE PROCEDURE spGetProcessedRecordsByBranch(IN pEmpId INT, IN pDate DATE, IN pBranchId INT)
BEGIN
  SELECT id, Shift_id, Date, InTime, OutTime, Defaulter, Approved, Remark,
         Valid_Entry, ChangeStatus_Id, Branch_ID
    FROM tblTimeRecord
   WHERE Employee_id = pEmpId AND Date = pDate AND Branch_ID = pBranchId
     AND ChangeStatus_Id NOT IN (3, 4)
   ORDER BY InTime, id;
END$$

-- Incomplete pairs (no out time) of the employee at the branch on the date.
DROP PROCEDURE IF EXISTS spGetInComPairBranch$$
CREATE PROCEDURE spGetInComPairBranch(IN pEmpId INT, IN pDate DATE, IN pBranchId INT)
BEGIN
  SELECT id, Employee_id, AttReg_Id, Date, InTime, OutTime
    FROM tblTimeRecord
   WHERE Employee_id = pEmpId AND Date = pDate AND Branch_ID = pBranchId
     AND OutTime = '1900-01-01 00:00:00'
     AND InTime <> '1900-01-01 00:00:00'
     AND ChangeStatus_Id NOT IN (3, 4, 8)
   ORDER BY InTime, id;
END$$

-- Current records of the employee at the branch dated from the previous day to the current day.
DROP PROCEDURE IF EXISTS spGetTRByPrCrDateBranch$$
CREATE PROCEDURE spGetTRByPrCrDateBranch(IN pEmpId INT, IN pPreDate DATE, IN pCurDate DATETIME, IN pBranchId INT)
BEGIN
  SELECT id, Employee_id, AttReg_Id, Date, InTime, OutTime
    FROM tblTimeRecord
   WHERE Employee_id = pEmpId AND Branch_ID = pBranchId
     AND Date BETWEEN pPreDate AND DATE(pCurDate)
     AND ChangeStatus_Id NOT IN (3, 4, 8)
   ORDER BY OutTime, id;
END$$

-- ============================================================ shift time records and breaks

DROP PROCEDURE IF EXISTS spStoreShiftTimeRecord$$
CREATE PROCEDURE spStoreShiftTimeRecord(IN pEmpId INT, IN pAttRegId INT, IN pShiftId INT, IN pDate DATE,
                                        IN pInTime DATETIME, IN pOutTime DATETIME, IN pDefaulter INT,
                                        IN pApproved INT, IN pBranchId INT,
                                        IN pRInTime DATETIME, IN pROutTime DATETIME)
BEGIN
  INSERT INTO tblShiftTimeRecord (Employee_id, AttReg_Id, ShiftId, Date, InTime, OutTime,
                                  Defaulter, Approved, Remark, Branch_ID, RInTime, ROutTime)
  VALUES (pEmpId, pAttRegId, pShiftId, pDate, pInTime, pOutTime,
          pDefaulter, pApproved, '', pBranchId, pRInTime, pROutTime);
END$$

DROP PROCEDURE IF EXISTS spUpdateShiftTimeRecord$$
CREATE PROCEDURE spUpdateShiftTimeRecord(IN pId INT, IN pShiftId INT, IN pInTime DATETIME, IN pOutTime DATETIME,
                                         IN pDefaulter INT, IN pApproved INT, IN pBranchId INT,
                                         IN pRInTime DATETIME, IN pROutTime DATETIME)
BEGIN
  UPDATE tblShiftTimeRecord
     SET ShiftId = pShiftId, InTime = pInTime, OutTime = pOutTime, Defaulter = pDefaulter,
         Approved = pApproved, Branch_ID = pBranchId, RInTime = pRInTime, ROutTime = pROutTime
   WHERE id = pId;
END$$

DROP PROCEDURE IF EXISTS spGetShiftTimeRecordNew$$
CREATE PROCEDURE spGetShiftTimeRecordNew(IN pEmpId INT, IN pDate DATE, IN pAttRegId INT)
BEGIN
  SELECT id, ShiftId, Date, InTime, OutTime, Defaulter, Approved, Remark, Branch_ID
    FROM tblShiftTimeRecord
   WHERE Employee_id = pEmpId AND Date = pDate AND AttReg_Id = pAttRegId
   ORDER BY InTime, id;
END$$

-- Id of the shift time record with exactly these values; no row when there is none.
DROP PROCEDURE IF EXISTS spGetshiftTimeRecordId$$
CREATE PROCEDURE spGetshiftTimeRecordId(IN pEmpId INT, IN pAttRegId INT, IN pShiftId INT, IN pDate DATE,
                                        IN pInTime DATETIME, IN pOutTime DATETIME, IN pBranchId INT)
BEGIN
  SELECT id FROM tblShiftTimeRecord
   WHERE Employee_id = pEmpId AND AttReg_Id = pAttRegId AND ShiftId = pShiftId AND Date = pDate
     AND InTime = pInTime AND OutTime = pOutTime AND Branch_ID = pBranchId
   ORDER BY id DESC
   LIMIT 1;
END$$

DROP PROCEDURE IF EXISTS spDeleteShiftTRByAttRegIdNew$$
CREATE PROCEDURE spDeleteShiftTRByAttRegIdNew(IN pAttRegId INT)
BEGIN
  DELETE FROM tblShiftTimeRecord WHERE AttReg_Id = pAttRegId;
END$$

-- Breaks of every shift time record of the register row.
DROP PROCEDURE IF EXISTS spDeleteBreakTMByAttRegIdNew$$
CREATE PROCEDURE spDeleteBreakTMByAttRegIdNew(IN pAttRegId INT)
BEGIN
  DELETE b FROM tblBreakTimeRecord b
    JOIN tblShiftTimeRecord s ON s.id = b.ShiftTR_Id
   WHERE s.AttReg_Id = pAttRegId;
END$$

-- Breaks of one shift time record.
DROP PROCEDURE IF EXISTS spDeleteBreakTimeRecord$$
CREATE PROCEDURE spDeleteBreakTimeRecord(IN pShiftTRId INT)
BEGIN
  DELETE FROM tblBreakTimeRecord WHERE ShiftTR_Id = pShiftTRId;
END$$

-- A break of a shift time record. Only 'HH:mm' is sent, so the date comes from the record:
-- the break out is the first such time at or after the record's in time, and the break in the
-- first such time at or after the break out.
DROP PROCEDURE IF EXISTS spAddBreakTimeRecord$$
CREATE PROCEDURE spAddBreakTimeRecord(IN pShiftTRId INT, IN pBreakId INT, IN pBreakOut TIME,
                                      IN pBreakIn TIME, IN pDefaulter INT)
BEGIN
  DECLARE vIn DATETIME;
  DECLARE vOut DATETIME;
  DECLARE vBack DATETIME;
  SELECT CASE WHEN InTime > '1900-01-01 00:00:00' THEN InTime ELSE TIMESTAMP(Date) END
    INTO vIn
    FROM tblShiftTimeRecord WHERE id = pShiftTRId;
  SET vOut = TIMESTAMP(DATE(vIn), pBreakOut);
  IF vOut < vIn THEN
    SET vOut = vOut + INTERVAL 1 DAY;
  END IF;
  SET vBack = TIMESTAMP(DATE(vOut), pBreakIn);
  IF vBack < vOut THEN
    SET vBack = vBack + INTERVAL 1 DAY;
  END IF;
  INSERT INTO tblBreakTimeRecord (ShiftTR_Id, Break_id, BreakOut, BreakIn, Defaulter)
  VALUES (pShiftTRId, pBreakId, vOut, vBack, pDefaulter);
END$$

-- ============================================================ total hours

DROP PROCEDURE IF EXISTS spDelShiftTotalHour$$
CREATE PROCEDURE spDelShiftTotalHour(IN pAttRegId INT)
BEGIN
  DELETE FROM tblShAttTotalHours WHERE AttReg_Id = pAttRegId;
END$$

DROP PROCEDURE IF EXISTS spDelVariTotalHour$$
CREATE PROCEDURE spDelVariTotalHour(IN pAttRegId INT)
BEGIN
  DELETE FROM tblAttTotalHours WHERE AttReg_Id = pAttRegId;
END$$

DELIMITER ;
