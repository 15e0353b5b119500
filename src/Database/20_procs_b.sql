-- Group B procedures: the ones called by the helper methods in FENROTODataHelper.EarnedHours.vb,
-- FENROTODataHelper.TotalHours.vb, FENROTODataHelper.ContractedHoursAndQueue.vb and FENROTODataHelper.DayCalc.vb (hours, earned and
-- contracted hours, day calculation, deduction and rounding rules, branch operation, mobile log,
-- fingerprint punch loaders). Helpers that nothing in the library calls get no procedure here.
--
-- Arguments arrive as the VB code writes them: quoted text ('12', '2026-12-01',
-- '2026-12-01 00:00:00', '4.308') or typed @parameters. Hours and minutes are DOUBLE, ids INT,
-- dates DATE, timestamps DATETIME. Loaded after 01_tables.sql:  mariadb timemanager < this file.

DELIMITER $$

-- ============================================================ earned hours per employee and date
-- tblEmpEarnHour: EarnedHour (earned leave hours) and ConEarnHours (contracted earned hours).

-- CheckEarnHourByEIdADate: the day's earn-hour rows (empty: none yet).
DROP PROCEDURE IF EXISTS spCheckEarnHourByEIdADate$$
CREATE PROCEDURE spCheckEarnHourByEIdADate(IN p_EmpId INT, IN p_AttDate DATE)
BEGIN
  SELECT Emp_Id, AttDate, EarnedHour, ConEarnHours
    FROM tblEmpEarnHour
   WHERE Emp_Id = p_EmpId AND AttDate = p_AttDate
   ORDER BY Id;
END$$

-- InsertEarnHourEIdADate: a new day row with its earned hours (no contracted hours yet).
DROP PROCEDURE IF EXISTS spInsertEarnHourEIdADate$$
CREATE PROCEDURE spInsertEarnHourEIdADate(IN p_EmpId INT, IN p_AttDate DATE, IN p_EarnHour DOUBLE,
                                          IN p_StatusCode INT, IN p_LastCalcTS DATETIME)
BEGIN
  INSERT INTO tblEmpEarnHour (Emp_Id, AttDate, EarnedHour, ConEarnHours, StatusCode, CalculateUpTo)
  VALUES (p_EmpId, p_AttDate, IFNULL(p_EarnHour, 0), 0, IFNULL(p_StatusCode, 0), p_LastCalcTS);
END$$

-- UpdateEarnHourEIdADate: same arguments as the insert; overwrites the day's earned hours.
DROP PROCEDURE IF EXISTS spUpdateEarnHourEIdADate$$
CREATE PROCEDURE spUpdateEarnHourEIdADate(IN p_EmpId INT, IN p_AttDate DATE, IN p_EarnHour DOUBLE,
                                          IN p_StatusCode INT, IN p_LastCalcTS DATETIME)
BEGIN
  UPDATE tblEmpEarnHour
     SET EarnedHour = IFNULL(p_EarnHour, 0),
         StatusCode = IFNULL(p_StatusCode, 0),
         CalculateUpTo = p_LastCalcTS
   WHERE Emp_Id = p_EmpId AND AttDate = p_AttDate;
END$$

-- UpdateEHByEIdADate: sets the day's earned hours only.
DROP PROCEDURE IF EXISTS spUpdateEHByEIdADate$$
CREATE PROCEDURE spUpdateEHByEIdADate(IN p_EmpId INT, IN p_ProcDate DATE, IN p_EarnHour DOUBLE)
BEGIN
  UPDATE tblEmpEarnHour
     SET EarnedHour = IFNULL(p_EarnHour, 0)
   WHERE Emp_Id = p_EmpId AND AttDate = p_ProcDate;
END$$

-- UpdateConEHEIdADate and UpdateConEHByEIDADate: sets the day's contracted earned hours.
DROP PROCEDURE IF EXISTS spUpdateConEHEIdADate$$
CREATE PROCEDURE spUpdateConEHEIdADate(IN p_EmpId INT, IN p_AttDate DATE, IN p_ConEH DOUBLE)
BEGIN
  UPDATE tblEmpEarnHour
     SET ConEarnHours = IFNULL(p_ConEH, 0)
   WHERE Emp_Id = p_EmpId AND AttDate = p_AttDate;
END$$

-- InsertEmpConEH: a new day row with earned hours, status, CalculateUpTo and contracted hours.
DROP PROCEDURE IF EXISTS spInsertEmpConEH$$
CREATE PROCEDURE spInsertEmpConEH(IN p_EmpId INT, IN p_AttDate DATE, IN p_EarnedHour DOUBLE,
                                  IN p_StatusCode INT, IN p_CalculateUpTo DATETIME, IN p_ConEarnHours DOUBLE)
BEGIN
  INSERT INTO tblEmpEarnHour (Emp_Id, AttDate, EarnedHour, ConEarnHours, StatusCode, CalculateUpTo)
  VALUES (p_EmpId, p_AttDate, IFNULL(p_EarnedHour, 0), IFNULL(p_ConEarnHours, 0),
          IFNULL(p_StatusCode, 0), p_CalculateUpTo);
END$$

-- GetEmpTotalDailyConEH: the daily contracted earned hours from start to end date, rows of one
-- date next to each other (the caller counts each date once).
DROP PROCEDURE IF EXISTS spGetEmpTotalDailyConEH$$
CREATE PROCEDURE spGetEmpTotalDailyConEH(IN p_EmpId INT, IN p_StartDate DATE, IN p_EndDate DATE)
BEGIN
  SELECT AttDate, ConEarnHours
    FROM tblEmpEarnHour
   WHERE Emp_Id = p_EmpId AND AttDate BETWEEN p_StartDate AND p_EndDate
   ORDER BY AttDate, Id;
END$$

-- ============================================================ weekly totals (WeekEnd = last day)

-- CheckEmpWeekTH: the week's row (empty: none yet).
DROP PROCEDURE IF EXISTS spCheckEmpWeekTH$$
CREATE PROCEDURE spCheckEmpWeekTH(IN p_EmpId INT, IN p_WeekEnd DATE)
BEGIN
  SELECT Emp_Id, WeekEnd, TotalHour, TotalEarnHours, ConEarnHour
    FROM tblEmpWeekTotal
   WHERE Emp_Id = p_EmpId AND WeekEnd = p_WeekEnd
   ORDER BY Id;
END$$

-- InsertEmpWeekTH: a new week row with its total hours (minutes of work, as the callers sum them).
DROP PROCEDURE IF EXISTS spInsertEmpWeekTH$$
CREATE PROCEDURE spInsertEmpWeekTH(IN p_EmpId INT, IN p_WeekEnd DATE, IN p_TotalHours DOUBLE)
BEGIN
  INSERT INTO tblEmpWeekTotal (Emp_Id, WeekEnd, TotalHour, TotalEarnHours, ConEarnHour)
  VALUES (p_EmpId, p_WeekEnd, IFNULL(p_TotalHours, 0), 0, 0);
END$$

-- InsertEmpWeekEarnTH: a new week row with its earned hours.
DROP PROCEDURE IF EXISTS spInsertEmpWeekEarnTH$$
CREATE PROCEDURE spInsertEmpWeekEarnTH(IN p_EmpId INT, IN p_WeekEnd DATE, IN p_TotalEarnHours DOUBLE)
BEGIN
  INSERT INTO tblEmpWeekTotal (Emp_Id, WeekEnd, TotalHour, TotalEarnHours, ConEarnHour)
  VALUES (p_EmpId, p_WeekEnd, 0, IFNULL(p_TotalEarnHours, 0), 0);
END$$

-- InsertEmpWeekConEH: a new week row with all three figures.
DROP PROCEDURE IF EXISTS spInsertEmpWeekConEH$$
CREATE PROCEDURE spInsertEmpWeekConEH(IN p_EmpId INT, IN p_WeekEnd DATE, IN p_TotalHour DOUBLE,
                                      IN p_TotalEarnHours DOUBLE, IN p_ConEarnHour DOUBLE)
BEGIN
  INSERT INTO tblEmpWeekTotal (Emp_Id, WeekEnd, TotalHour, TotalEarnHours, ConEarnHour)
  VALUES (p_EmpId, p_WeekEnd, IFNULL(p_TotalHour, 0), IFNULL(p_TotalEarnHours, 0), IFNULL(p_ConEarnHour, 0));
END$$

-- UpdateEmpWeekTH: sets the week's total hours.
DROP PROCEDURE IF EXISTS spUpdateEmpWeekTH$$
CREATE PROCEDURE spUpdateEmpWeekTH(IN p_EmpId INT, IN p_WeekEnd DATE, IN p_TotalHours DOUBLE)
BEGIN
  UPDATE tblEmpWeekTotal SET TotalHour = IFNULL(p_TotalHours, 0)
   WHERE Emp_Id = p_EmpId AND WeekEnd = p_WeekEnd;
END$$

-- UpdateEmpWeekEarnTH: sets the week's earned hours.
DROP PROCEDURE IF EXISTS spUpdateEmpWeekEarnTH$$
CREATE PROCEDURE spUpdateEmpWeekEarnTH(IN p_EmpId INT, IN p_WeekEnd DATE, IN p_TotalEarnHour DOUBLE)
BEGIN
  UPDATE tblEmpWeekTotal SET TotalEarnHours = IFNULL(p_TotalEarnHour, 0)
   WHERE Emp_Id = p_EmpId AND WeekEnd = p_WeekEnd;
END$$

-- UpdateEmpWeekConEarnTH: sets the week's contracted earned hours.
DROP PROCEDURE IF EXISTS spUpdateEmpWeekConEarnTH$$
CREATE PROCEDURE spUpdateEmpWeekConEarnTH(IN p_EmpId INT, IN p_WeekEnd DATE, IN p_TotalConEarnHour DOUBLE)
BEGIN
  UPDATE tblEmpWeekTotal SET ConEarnHour = IFNULL(p_TotalConEarnHour, 0)
   WHERE Emp_Id = p_EmpId AND WeekEnd = p_WeekEnd;
END$$

-- ============================================================ earned-leave balance (tblEmpEarnLeave)
-- TotalEarns_Hours and TotalConEarn_Hours are the balances SpGetEmployeeEarnLeaveData reads back.

-- StoreEmployeeEarnLeave: the employee's first balance row; AllocateHours is the earned total.
DROP PROCEDURE IF EXISTS spStoreEmployeeEarnLeave$$
CREATE PROCEDURE spStoreEmployeeEarnLeave(IN p_EmpId INT, IN p_AllocateHours DOUBLE, IN p_SpentHours DOUBLE)
BEGIN
  INSERT INTO tblEmpEarnLeave (Emp_Id, TotalEarns_Hours, TotalConEarn_Hours, Allocate_Hours,
                               Spent_Hours, ActualEarn_Hours, UpdatedOn)
  VALUES (p_EmpId, IFNULL(p_AllocateHours, 0), 0, IFNULL(p_AllocateHours, 0),
          IFNULL(p_SpentHours, 0), IFNULL(p_AllocateHours, 0), NOW())
  ON DUPLICATE KEY UPDATE TotalEarns_Hours = VALUES(TotalEarns_Hours),
                          Allocate_Hours   = VALUES(Allocate_Hours),
                          Spent_Hours      = VALUES(Spent_Hours),
                          ActualEarn_Hours = VALUES(ActualEarn_Hours),
                          UpdatedOn        = NOW();
END$$

-- InsertConEarnHour: the employee's first balance row with actual earned, spent and contracted
-- earned hours.
DROP PROCEDURE IF EXISTS spInsertConEarnHour$$
CREATE PROCEDURE spInsertConEarnHour(IN p_EmpId INT, IN p_ActualEH DOUBLE, IN p_SpentHours DOUBLE, IN p_ConEH DOUBLE)
BEGIN
  INSERT INTO tblEmpEarnLeave (Emp_Id, TotalEarns_Hours, TotalConEarn_Hours, Allocate_Hours,
                               Spent_Hours, ActualEarn_Hours, UpdatedOn)
  VALUES (p_EmpId, IFNULL(p_ActualEH, 0), IFNULL(p_ConEH, 0), 0,
          IFNULL(p_SpentHours, 0), IFNULL(p_ActualEH, 0), NOW())
  ON DUPLICATE KEY UPDATE TotalEarns_Hours   = VALUES(TotalEarns_Hours),
                          TotalConEarn_Hours = VALUES(TotalConEarn_Hours),
                          Spent_Hours        = VALUES(Spent_Hours),
                          ActualEarn_Hours   = VALUES(ActualEarn_Hours),
                          UpdatedOn          = NOW();
END$$

-- ============================================================ shift total hours (tblShAttTotalHours)
-- Hours here are minutes of work, as ProcessHoursShift and the weekly sums compute them.

-- CheckShAttBIdAvail: the stored totals of one register row at one branch (empty: none yet).
DROP PROCEDURE IF EXISTS spCheckShAttBIdAvail$$
CREATE PROCEDURE spCheckShAttBIdAvail(IN p_AttRegId INT, IN p_BranchId INT)
BEGIN
  SELECT AttReg_Id, Branch_Id, ActualHours, Early_DeHours, Late_DeHours, DeductedHour, BreakHours
    FROM tblShAttTotalHours
   WHERE AttReg_Id = p_AttRegId AND Branch_Id = p_BranchId
   ORDER BY id;
END$$

-- InsertShAttToalHours: TotalHours goes to ActualHours, LateDeMin to Late_DeHours, EarlyDeMin to
-- Early_DeHours (the order the VB text sends them).
DROP PROCEDURE IF EXISTS spInsertShAttToalHours$$
CREATE PROCEDURE spInsertShAttToalHours(IN p_AttRegId INT, IN p_BranchId INT, IN p_TotalHours DOUBLE,
                                        IN p_LateDeMin DOUBLE, IN p_EarlyDeMin DOUBLE, IN p_DeductedHour DOUBLE,
                                        IN p_BreakHour DOUBLE, IN p_IsDefault INT)
BEGIN
  INSERT INTO tblShAttTotalHours (AttReg_Id, Branch_Id, ActualHours, Early_DeHours, Late_DeHours,
                                  DeductedHour, BreakHours, IsDefault)
  VALUES (p_AttRegId, p_BranchId, IFNULL(p_TotalHours, 0), IFNULL(p_EarlyDeMin, 0), IFNULL(p_LateDeMin, 0),
          IFNULL(p_DeductedHour, 0), IFNULL(p_BreakHour, 0), IFNULL(p_IsDefault, 0));
END$$

-- UpdateShAttTotalHours: same arguments; overwrites the row of that register and branch.
DROP PROCEDURE IF EXISTS spUpdateShAttTotalHours$$
CREATE PROCEDURE spUpdateShAttTotalHours(IN p_AttRegId INT, IN p_BranchId INT, IN p_TotalHours DOUBLE,
                                         IN p_LateDeMin DOUBLE, IN p_EarlyDeMin DOUBLE, IN p_DeductedHour DOUBLE,
                                         IN p_BreakHour DOUBLE, IN p_IsDefault INT)
BEGIN
  UPDATE tblShAttTotalHours
     SET ActualHours   = IFNULL(p_TotalHours, 0),
         Late_DeHours  = IFNULL(p_LateDeMin, 0),
         Early_DeHours = IFNULL(p_EarlyDeMin, 0),
         DeductedHour  = IFNULL(p_DeductedHour, 0),
         BreakHours    = IFNULL(p_BreakHour, 0),
         IsDefault     = IFNULL(p_IsDefault, 0)
   WHERE AttReg_Id = p_AttRegId AND Branch_Id = p_BranchId;
END$$

-- GetShTotalHours: shift totals of the employee's register rows dated from..to.
DROP PROCEDURE IF EXISTS spGetShTotalHours$$
CREATE PROCEDURE spGetShTotalHours(IN p_FromDate DATE, IN p_ToDate DATE, IN p_EmpId INT)
BEGIN
  SELECT t.ActualHours, t.Early_DeHours, t.Late_DeHours, t.DeductedHour, t.BreakHours, t.IsDefault
    FROM tblShAttTotalHours t
    JOIN tblAttendanceRegister a ON a.id = t.AttReg_Id
   WHERE a.Employee_ID = p_EmpId AND a.Attendance_Date BETWEEN p_FromDate AND p_ToDate
   ORDER BY a.Attendance_Date, t.id;
END$$

-- GetShiftTHAttRegID: shift totals of one register row.
DROP PROCEDURE IF EXISTS spGetShiftTHAttRegID$$
CREATE PROCEDURE spGetShiftTHAttRegID(IN p_AttRegId INT)
BEGIN
  SELECT ActualHours, Early_DeHours, Late_DeHours, DeductedHour, BreakHours, IsDefault
    FROM tblShAttTotalHours
   WHERE AttReg_Id = p_AttRegId
   ORDER BY id;
END$$

-- ============================================================ variable total hours (tblAttTotalHours)

-- GetVariTotalHours: variable-pattern totals of the employee's register rows dated from..to.
DROP PROCEDURE IF EXISTS spGetVariTotalHours$$
CREATE PROCEDURE spGetVariTotalHours(IN p_FromDate DATE, IN p_ToDate DATE, IN p_EmpId INT)
BEGIN
  SELECT t.TotalHours, t.BreakHours
    FROM tblAttTotalHours t
    JOIN tblAttendanceRegister a ON a.id = t.AttReg_Id
   WHERE a.Employee_ID = p_EmpId AND a.Attendance_Date BETWEEN p_FromDate AND p_ToDate
   ORDER BY a.Attendance_Date, t.id;
END$$

-- GetVariTHAttRegID: variable-pattern totals of one register row.
DROP PROCEDURE IF EXISTS spGetVariTHAttRegID$$
CREATE PROCEDURE spGetVariTHAttRegID(IN p_AttRegId INT)
BEGIN
  SELECT TotalHours, BreakHours
    FROM tblAttTotalHours
   WHERE AttReg_Id = p_AttRegId
   ORDER BY id;
END$$

-- ============================================================ shift time records and breaks
-- A missing in or out time comes back as the 1900-01-01 00:00:00 marker the callers test for
-- (they cannot read NULL).

-- GetShTRByAttIdEmpId: the register row's shift time records for the day, from LastETS on
-- (the callers pass 1900-01-01 00:00:00 for all of them).
DROP PROCEDURE IF EXISTS spGetShTRByAttIdEmpId$$
CREATE PROCEDURE spGetShTRByAttIdEmpId(IN p_EmpId INT, IN p_AttRegId INT, IN p_ProcDate DATE, IN p_LastETS DATETIME)
BEGIN
  SELECT id AS Id, Employee_id AS EmployeeId, AttReg_Id AS AttRegId, Branch_ID, ShiftId, Date,
         IFNULL(InTime, TIMESTAMP'1900-01-01 00:00:00') AS InTime,
         IFNULL(OutTime, TIMESTAMP'1900-01-01 00:00:00') AS OutTime
    FROM tblShiftTimeRecord
   WHERE Employee_id = p_EmpId AND AttReg_Id = p_AttRegId AND Date = p_ProcDate
     AND (p_LastETS IS NULL OR IFNULL(InTime, TIMESTAMP'1900-01-01 00:00:00') >= p_LastETS)
   ORDER BY IFNULL(InTime, TIMESTAMP'1900-01-01 00:00:00'), id;
END$$

-- GetShTRByAIDEIdPDate: the register row's shift time records for the day (reprocess).
DROP PROCEDURE IF EXISTS spGetShTRByAIDEIdPDate$$
CREATE PROCEDURE spGetShTRByAIDEIdPDate(IN p_EmpId INT, IN p_AttRegId INT, IN p_ProcDate DATE)
BEGIN
  SELECT id AS Id, Employee_id AS EmployeeId, AttReg_Id AS AttRegId, Branch_ID, ShiftId, Date,
         IFNULL(InTime, TIMESTAMP'1900-01-01 00:00:00') AS InTime,
         IFNULL(OutTime, TIMESTAMP'1900-01-01 00:00:00') AS OutTime
    FROM tblShiftTimeRecord
   WHERE Employee_id = p_EmpId AND AttReg_Id = p_AttRegId AND Date = p_ProcDate
   ORDER BY IFNULL(InTime, TIMESTAMP'1900-01-01 00:00:00'), id;
END$$

-- GetBrTRByShTr: the complete break pairs of one shift time record (a side still at the
-- 1900-01-01 00:00:00 marker is an unfinished break and is left out).
DROP PROCEDURE IF EXISTS spGetBrTRByShTr$$
CREATE PROCEDURE spGetBrTRByShTr(IN p_ShTrId INT)
BEGIN
  SELECT Break_id, BreakOut, BreakIn
    FROM tblBreakTimeRecord
   WHERE ShiftTR_Id = p_ShTrId
     AND BreakOut > '1900-01-01 00:00:00' AND BreakIn > '1900-01-01 00:00:00'
   ORDER BY BreakOut, id;
END$$

-- UpdateRoundSTR: stores the rounded in and out times of a shift time record.
DROP PROCEDURE IF EXISTS spUpdateRoundSTR$$
CREATE PROCEDURE spUpdateRoundSTR(IN p_STRId INT, IN p_RInTime DATETIME, IN p_ROutTime DATETIME)
BEGIN
  UPDATE tblShiftTimeRecord SET RInTime = p_RInTime, ROutTime = p_ROutTime
   WHERE id = p_STRId;
END$$

-- getShiftTime: the shift's times of day (DATETIME on 1900-01-01) and whether it ends next day.
DROP PROCEDURE IF EXISTS spgetShiftTime$$
CREATE PROCEDURE spgetShiftTime(IN p_ShiftId BIGINT)
BEGIN
  SELECT InTime, OutTime, PlusDay AS Plus_Day
    FROM tblShift
   WHERE Id = p_ShiftId;
END$$

-- ============================================================ deduction and rounding rules

-- GetShDeductionRuleId: the shift's deduction rule id, 0 when it has none.
DROP PROCEDURE IF EXISTS spGetShDeductionId$$
CREATE PROCEDURE spGetShDeductionId(IN p_ShiftId INT)
BEGIN
  SELECT IFNULL(Deduction_Id, 0) AS Deduction_Id FROM tblShift WHERE Id = p_ShiftId;
END$$

-- GetDefaultDeRule: the default rule set (Rule_Type 'Late' or 'Early').
DROP PROCEDURE IF EXISTS spGetDefaultDeRule$$
CREATE PROCEDURE spGetDefaultDeRule()
BEGIN
  SELECT Deduction_Id, UpFrom, UpTo, Rule_Type, Deduction_In_Min
    FROM tblDeductionRule
   WHERE IsDefault = 1
   ORDER BY Id;
END$$

-- GetShiftDeductionRule: the bands of one deduction rule.
DROP PROCEDURE IF EXISTS spGetShiftDeductionRule$$
CREATE PROCEDURE spGetShiftDeductionRule(IN p_DeductionId INT)
BEGIN
  SELECT Deduction_Id, UpFrom, UpTo, Rule_Type, Deduction_In_Min
    FROM tblDeductionRule
   WHERE Deduction_Id = p_DeductionId
   ORDER BY Id;
END$$

-- CheckRoundDeductStatus: the account-wide round / deduct switches.
DROP PROCEDURE IF EXISTS spCheckRoundDeductStatus$$
CREATE PROCEDURE spCheckRoundDeductStatus()
BEGIN
  SELECT Round_Status, Deduction_Status FROM tblAccountSettings ORDER BY Id LIMIT 1;
END$$

-- GetBranchRounding: the branch's round-off steps (minutes), round-off kinds (text such as
-- 'CustomIn', 'Custom', 'Round to shift', 'Upper', 'Lower') and grace minutes.
DROP PROCEDURE IF EXISTS spGetBranchRounding$$
CREATE PROCEDURE spGetBranchRounding(IN p_BranchId INT)
BEGIN
  SELECT InTimeRoundOff, OutTimeRoundOff, OTRoundOff,
         InTimeRoundOffStatus, OutTimeRoundOffStatus, OTRoundOffStatus,
         InGraceTime, OutGraceTime, EarlyLateGrace
    FROM tblBranch
   WHERE Id = p_BranchId;
END$$

-- ============================================================ branch and account settings

-- GetDayOfWeek: the English name of the day a week starts on.
DROP PROCEDURE IF EXISTS spGetDayOfWeek$$
CREATE PROCEDURE spGetDayOfWeek()
BEGIN
  SELECT FirstDayOfWeek FROM tblAccountSettings ORDER BY Id LIMIT 1;
END$$

-- CheckVisibilityStatus: 1 when the branch runs the visibility / 24-hour process.
DROP PROCEDURE IF EXISTS spCheckVisibilityStatus$$
CREATE PROCEDURE spCheckVisibilityStatus(IN p_BranchId INT)
BEGIN
  SELECT VisibilityStatus FROM tblBranch WHERE Id = p_BranchId;
END$$

-- GetBranchContractHour: the branch's weekly contract hours (no row or 0: none).
DROP PROCEDURE IF EXISTS spGetMaxContractHours$$
CREATE PROCEDURE spGetMaxContractHours(IN p_BranchId INT)
BEGIN
  SELECT MaxContractHours FROM tblBranch WHERE Id = p_BranchId;
END$$

-- GetBranchDOO: the branch's days of operation per week.
DROP PROCEDURE IF EXISTS spGetBranchDOO$$
CREATE PROCEDURE spGetBranchDOO(IN p_BranchId INT)
BEGIN
  SELECT DOO FROM tblBranch WHERE Id = p_BranchId;
END$$

-- GetBranchOperation: the branch's operating times (DATETIME on 1900-01-01; a missing one comes
-- back as 1900-01-01 00:00:00), its 24-hour flag and visibility hours.
DROP PROCEDURE IF EXISTS spGetBranchOperation$$
CREATE PROCEDURE spGetBranchOperation(IN p_BranchId INT)
BEGIN
  SELECT Id AS BranchId,
         IFNULL(OperationInTime, TIMESTAMP'1900-01-01 00:00:00') AS InTime,
         IFNULL(OperationOutTime, TIMESTAMP'1900-01-01 00:00:00') AS OutTime,
         Is24Hours AS v24Hours,
         VisibilityHours
    FROM tblBranch
   WHERE Id = p_BranchId;
END$$

-- ============================================================ contracted hours

-- GetConHourByEmpIdPDate: the employee's contract in force on the date, latest first.
DROP PROCEDURE IF EXISTS spGetConHourByEmpIdPDate$$
CREATE PROCEDURE spGetConHourByEmpIdPDate(IN p_EmpId INT, IN p_PDate DATE)
BEGIN
  SELECT Hours, FromDate, ToDate
    FROM tblContractedHours
   WHERE Emp_Id = p_EmpId AND p_PDate BETWEEN FromDate AND ToDate
   ORDER BY FromDate DESC, Id DESC;
END$$

-- GetConHoursById: the weekly hours of one contract row (no row: none).
DROP PROCEDURE IF EXISTS spGetConHoursById$$
CREATE PROCEDURE spGetConHoursById(IN p_ConId INT)
BEGIN
  SELECT Hours FROM tblContractedHours WHERE Id = p_ConId;
END$$

-- ============================================================ employee details

-- GetEmpDOJ: date of joining and leaving; a missing join date comes back as 1900-01-01.
DROP PROCEDURE IF EXISTS spGetEmpDOJDOL$$
CREATE PROCEDURE spGetEmpDOJDOL(IN p_EmpId INT)
BEGIN
  SELECT IFNULL(DOJ, DATE'1900-01-01') AS DOJ, DOL FROM tblEmployee WHERE Id = p_EmpId;
END$$

-- GetPWDapproveStatus: 1 when password punches count for the employee.
DROP PROCEDURE IF EXISTS spGetPWDapproveStatus$$
CREATE PROCEDURE spGetPWDapproveStatus(IN p_EmpId INT)
BEGIN
  SELECT PWDApproveStatus FROM tblEmployee WHERE Id = p_EmpId;
END$$

-- GetHWapproveStatus: 1 when hardware (card) punches count for the employee.
DROP PROCEDURE IF EXISTS spGetHWapproveStatus$$
CREATE PROCEDURE spGetHWapproveStatus(IN p_EmpId INT)
BEGIN
  SELECT HWApproveStatus FROM tblEmployee WHERE Id = p_EmpId;
END$$

-- GetEmpAuxBranchDetails: every aux / multi-branch allocation of the employee.
DROP PROCEDURE IF EXISTS spGetEmpMultiBranchAllDetails$$
CREATE PROCEDURE spGetEmpMultiBranchAllDetails(IN p_EmpId INT)
BEGIN
  SELECT Emp_Id, Branch_Id, FromDate, ToDate
    FROM tblEmpMultiBranch
   WHERE Emp_Id = p_EmpId
   ORDER BY FromDate, Id;
END$$

-- ============================================================ attendance register and time records

-- GetAttendanceRegisterId (two arguments): the employee's register rows of the date.
DROP PROCEDURE IF EXISTS spGetAttRegByEmpId$$
CREATE PROCEDURE spGetAttRegByEmpId(IN p_EmpId INT, IN p_AttDate DATE)
BEGIN
  SELECT Employee_ID, id, Attendance_Date, AttStatus, Branch_Id
    FROM tblAttendanceRegister
   WHERE Employee_ID = p_EmpId AND Attendance_Date = p_AttDate
   ORDER BY id;
END$$

-- UpdateLateEarlyFlag: the register row's late/early flag.
DROP PROCEDURE IF EXISTS spUpdateLateEarlyFlag$$
CREATE PROCEDURE spUpdateLateEarlyFlag(IN p_AttRegId INT, IN p_LateEarlyFlag INT)
BEGIN
  UPDATE tblAttendanceRegister SET Late_Early_Status = IFNULL(p_LateEarlyFlag, 0)
   WHERE id = p_AttRegId;
END$$

-- GetTRCurrentTSInPrevious: the previous day's time records at the branch, in on the previous day,
-- whose out time is miss-punched: it falls on the current day (at or after p_CurrentDate 00:00:00)
-- more than the branch's visibility hours after the in; night pairs within those hours stay whole.
-- Stale (3, 4) and deleted (8) records are left out.
DROP PROCEDURE IF EXISTS spGetTRCurrentTSInPrevious$$
CREATE PROCEDURE spGetTRCurrentTSInPrevious(IN p_EmpId INT, IN p_PreviousDate DATE,
                                            IN p_CurrentDate DATETIME, IN p_BranchId INT)
BEGIN
  SELECT id, AttReg_Id, Date,
         IFNULL(InTime, TIMESTAMP'1900-01-01 00:00:00') AS InTime, OutTime
    FROM tblTimeRecord
   WHERE Employee_id = p_EmpId AND Date = p_PreviousDate AND Branch_ID = p_BranchId
     AND InTime < p_CurrentDate AND OutTime >= p_CurrentDate
     AND OutTime > InTime + INTERVAL (SELECT VisibilityHours FROM tblBranch WHERE Id = p_BranchId) HOUR
     AND ChangeStatus_Id NOT IN (3, 4, 8)
   ORDER BY InTime, id;
END$$

-- UpdateTrOutTime: closes such a record at the end of its own day (AttDate 23:59:59).
DROP PROCEDURE IF EXISTS spUpdateTrOutTime$$
CREATE PROCEDURE spUpdateTrOutTime(IN p_TrId INT, IN p_AttRegId INT, IN p_AttDate DATE)
BEGIN
  UPDATE tblTimeRecord
     SET OutTime = TIMESTAMP(p_AttDate, '23:59:59')
   WHERE id = p_TrId AND AttReg_Id = p_AttRegId;
END$$

-- ============================================================ punches

-- GetEmpTimeLogFP: the employee's fingerprint punches in the window.
DROP PROCEDURE IF EXISTS spGetEmpTimeLogFP$$
CREATE PROCEDURE spGetEmpTimeLogFP(IN p_EmpId INT, IN p_FromDate DATETIME, IN p_ToDate DATETIME)
BEGIN
  CALL spReadPunches(p_EmpId, NULL, NULL, p_FromDate, p_ToDate, 'FP');
END$$

-- GetEmpTimeLogFPHW: the employee's fingerprint and hardware (card) punches in the window.
DROP PROCEDURE IF EXISTS spGetEmpTimeLogFPHW$$
CREATE PROCEDURE spGetEmpTimeLogFPHW(IN p_EmpId INT, IN p_FromDate DATETIME, IN p_ToDate DATETIME)
BEGIN
  CALL spReadPunches(p_EmpId, NULL, NULL, p_FromDate, p_ToDate, 'FP,HW');
END$$

-- GetEmpTimeLogFPLastTr: fingerprint punches from the exact last processed moment on.
DROP PROCEDURE IF EXISTS spGetEmpTimeLogFPLastTr$$
CREATE PROCEDURE spGetEmpTimeLogFPLastTr(IN p_EmpId INT, IN p_FromDate DATETIME, IN p_ToDate DATETIME)
BEGIN
  CALL spReadPunches(p_EmpId, NULL, NULL, p_FromDate, p_ToDate, 'FP');
END$$

-- GetUniqueBrIDTS: the employee's own branch, punches or not, and the branches the employee
-- punched at in the window.
DROP PROCEDURE IF EXISTS spGetUniqueBrIdTS$$
CREATE PROCEDURE spGetUniqueBrIdTS(IN p_EmpId INT, IN p_FromDate DATETIME, IN p_ToDate DATETIME)
BEGIN
  SELECT Branch_Id
    FROM (SELECT Branch_Id, TimeStamp FROM tblAttendanceLog
           WHERE Emp_Id = p_EmpId AND TimeStamp BETWEEN p_FromDate AND p_ToDate
          UNION ALL SELECT Branch_Id, NULL FROM tblEmployee WHERE Id = p_EmpId) b
   WHERE Branch_Id IS NOT NULL
   GROUP BY Branch_Id
   ORDER BY MIN(TimeStamp);
END$$

-- GetMobileLog: the employee's mobile punches in the window.
DROP PROCEDURE IF EXISTS spGetMobileLog$$
CREATE PROCEDURE spGetMobileLog(IN p_EmpId INT, IN p_FromDate DATETIME, IN p_ToDate DATETIME)
BEGIN
  SELECT Emp_Id, TimeStamp, Mode
    FROM tblMobileLog
   WHERE Emp_Id = p_EmpId AND TimeStamp BETWEEN p_FromDate AND p_ToDate
   ORDER BY TimeStamp, Id;
END$$

-- ============================================================ leave day calculation
-- tblEmployeeLeave holds the employee's days per leave type; the day calculation adds to its
-- Allocated_Days. tblLeaveCalculation holds the auto-calculation percentage per leave type.

-- GetEmployeeLeave: the employee's leave types and days.
DROP PROCEDURE IF EXISTS spGetEmpLeaveDetails$$
CREATE PROCEDURE spGetEmpLeaveDetails(IN p_EmpId INT)
BEGIN
  SELECT Leave_Id, Allocated_Days
    FROM tblEmployeeLeave
   WHERE Emp_Id = p_EmpId
   ORDER BY Leave_Id, Id;
END$$

-- GetLeaveCalulation: per leave type (returned as id) its percentages, older rows first so
-- that the caller's last match is the latest.
DROP PROCEDURE IF EXISTS spGetLeaveCalulation$$
CREATE PROCEDURE spGetLeaveCalulation()
BEGIN
  SELECT Leave_Id AS id, Calc_Percentage, EffectiveFrom
    FROM tblLeaveCalculation
   ORDER BY Leave_Id, EffectiveFrom, id;
END$$

-- CheckDateWiseDayCalc: the date's day value for one leave type.
DROP PROCEDURE IF EXISTS spCheckDateWiseDayCalc$$
CREATE PROCEDURE spCheckDateWiseDayCalc(IN p_EmpId INT, IN p_LeaveId INT, IN p_AttDate DATE)
BEGIN
  SELECT Id, Emp_Id, Leave_Id, AttDate, DayValue
    FROM tblDateWiseDayCalc
   WHERE Emp_Id = p_EmpId AND Leave_Id = p_LeaveId AND AttDate = p_AttDate
   ORDER BY Id;
END$$

DROP PROCEDURE IF EXISTS spInsertDateWiseDayCalc$$
CREATE PROCEDURE spInsertDateWiseDayCalc(IN p_EmpId INT, IN p_LeaveId INT, IN p_AttDate DATE, IN p_DayValue DOUBLE)
BEGIN
  INSERT INTO tblDateWiseDayCalc (Emp_Id, Leave_Id, AttDate, DayValue)
  VALUES (p_EmpId, p_LeaveId, p_AttDate, IFNULL(p_DayValue, 0));
END$$

DROP PROCEDURE IF EXISTS spUpdateDateWiseDayCalc$$
CREATE PROCEDURE spUpdateDateWiseDayCalc(IN p_EmpId INT, IN p_LeaveId INT, IN p_AttDate DATE, IN p_DayValue DOUBLE)
BEGIN
  UPDATE tblDateWiseDayCalc SET DayValue = IFNULL(p_DayValue, 0)
   WHERE Emp_Id = p_EmpId AND Leave_Id = p_LeaveId AND AttDate = p_AttDate;
END$$

-- GetWeekWiseDayCalc: the week's day value for one leave type.
DROP PROCEDURE IF EXISTS spGetWeekWiseDayCalc$$
CREATE PROCEDURE spGetWeekWiseDayCalc(IN p_EmpId INT, IN p_LeaveId INT, IN p_WeekEnd DATE)
BEGIN
  SELECT Id, Emp_Id, Leave_Id, WeekEnd, WeekValue
    FROM tblWeekWiseDayCalc
   WHERE Emp_Id = p_EmpId AND Leave_Id = p_LeaveId AND WeekEnd = p_WeekEnd
   ORDER BY Id;
END$$

DROP PROCEDURE IF EXISTS spInsertWeekWiseDayCalc$$
CREATE PROCEDURE spInsertWeekWiseDayCalc(IN p_EmpId INT, IN p_LeaveId INT, IN p_WeekEnd DATE, IN p_WeekValue DOUBLE)
BEGIN
  INSERT INTO tblWeekWiseDayCalc (Emp_Id, Leave_Id, WeekEnd, WeekValue)
  VALUES (p_EmpId, p_LeaveId, p_WeekEnd, IFNULL(p_WeekValue, 0));
END$$

DROP PROCEDURE IF EXISTS spUpdateWeekWiseDayCalc$$
CREATE PROCEDURE spUpdateWeekWiseDayCalc(IN p_EmpId INT, IN p_LeaveId INT, IN p_WeekEnd DATE, IN p_WeekValue DOUBLE)
BEGIN
  UPDATE tblWeekWiseDayCalc SET WeekValue = IFNULL(p_WeekValue, 0)
   WHERE Emp_Id = p_EmpId AND Leave_Id = p_LeaveId AND WeekEnd = p_WeekEnd;
END$$

-- GetEmployeeLeaveEmpIdLId: the employee's total days of one leave type.
DROP PROCEDURE IF EXISTS spGetEmployeeLeaveEmpIdLId$$
CREATE PROCEDURE spGetEmployeeLeaveEmpIdLId(IN p_EmpId INT, IN p_LeaveId INT)
BEGIN
  SELECT Emp_Id, Leave_Id, Allocated_Days
    FROM tblEmployeeLeave
   WHERE Emp_Id = p_EmpId AND Leave_Id = p_LeaveId
   ORDER BY Id;
END$$

DROP PROCEDURE IF EXISTS spInsertEmpTotalDayCalc$$
CREATE PROCEDURE spInsertEmpTotalDayCalc(IN p_EmpId INT, IN p_LeaveId INT, IN p_AllocatedDays DOUBLE)
BEGIN
  INSERT INTO tblEmployeeLeave (Emp_Id, Leave_Id, Allocated_Days)
  VALUES (p_EmpId, p_LeaveId, IFNULL(p_AllocatedDays, 0));
END$$

DROP PROCEDURE IF EXISTS spUpdateEmpTotalDayCalc$$
CREATE PROCEDURE spUpdateEmpTotalDayCalc(IN p_EmpId INT, IN p_LeaveId INT, IN p_AllocatedDays DOUBLE)
BEGIN
  UPDATE tblEmployeeLeave SET Allocated_Days = IFNULL(p_AllocatedDays, 0)
   WHERE Emp_Id = p_EmpId AND Leave_Id = p_LeaveId;
END$$

DELIMITER ;
