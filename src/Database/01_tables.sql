-- Tables of the attendance-processing database (MariaDB, InnoDB, utf8mb4).
-- Loaded first; the procedure files (10_, 20_, 30_...) come after it.
-- Plain tables: no triggers, views or foreign keys. Column names are the ones the VB callers read.
-- Times of day (shift and branch operation in/out) are DATETIME on 1900-01-01.
-- Hours are DOUBLE. Flags and status ids are INT.

-- ---------------------------------------------------------------- settings
-- One row: account-wide settings.
CREATE TABLE IF NOT EXISTS tblAccountSettings (
  Id               INT NOT NULL AUTO_INCREMENT PRIMARY KEY,
  FirstDayOfWeek   VARCHAR(20) NOT NULL DEFAULT 'Monday',   -- English day name
  HolidayShowFlag  INT NOT NULL DEFAULT 0,
  IgnoreCount      INT NOT NULL DEFAULT 0,                  -- punches within this many minutes are ignored
  MBreakFlag       INT NOT NULL DEFAULT 0,                  -- manual-break flag
  Round_Status     INT NOT NULL DEFAULT 0,
  Deduction_Status INT NOT NULL DEFAULT 0
) ENGINE=InnoDB DEFAULT CHARSET=utf8mb4;

-- System parameters (in/out slots and their rounding minutes).
CREATE TABLE IF NOT EXISTS tblSystemParams (
  Id                   INT NOT NULL AUTO_INCREMENT PRIMARY KEY,
  InSlot               INT NOT NULL DEFAULT 0,
  OutSlot              INT NOT NULL DEFAULT 0,
  InSlotMins_Rounding  INT NOT NULL DEFAULT 0,
  OutSlotMins_Rounding INT NOT NULL DEFAULT 0
) ENGINE=InnoDB DEFAULT CHARSET=utf8mb4;

CREATE TABLE IF NOT EXISTS tblTimeZone (
  TimeZonesId INT NOT NULL AUTO_INCREMENT PRIMARY KEY,
  TimeZones   VARCHAR(100) NOT NULL                          -- e.g. 'GMT Standard Time'
) ENGINE=InnoDB DEFAULT CHARSET=utf8mb4;

-- First day of the leave year (the latest row whose StartDate is not after today counts).
CREATE TABLE IF NOT EXISTS tblLeaveYearStart (
  Id        INT NOT NULL AUTO_INCREMENT PRIMARY KEY,
  StartDate DATE NOT NULL
) ENGINE=InnoDB DEFAULT CHARSET=utf8mb4;

-- Fixed attendance status ids (02_fixed_rows.sql): 1 Present, 2 Absent, 3 OnWorkOff,
-- 4 OnHoliday, 5 OnLeave, 6 PresentOnHoliday.
CREATE TABLE IF NOT EXISTS tblAttendanceStatus (
  Id   INT NOT NULL PRIMARY KEY,
  Name VARCHAR(50) NOT NULL
) ENGINE=InnoDB DEFAULT CHARSET=utf8mb4;

-- ---------------------------------------------------------------- branches and people
CREATE TABLE IF NOT EXISTS tblBranch (
  Id                     INT NOT NULL AUTO_INCREMENT PRIMARY KEY,
  Branch_Code            VARCHAR(50)  NOT NULL DEFAULT '',
  Branch_Name            VARCHAR(200) NOT NULL DEFAULT '',
  Region_Id              INT NULL,
  TimeZone_Id            INT NULL,                          -- tblTimeZone.TimeZonesId
  VisibilityStatus       INT NOT NULL DEFAULT 0,            -- FENROTO picks the pattern class by it
  VisibilityHours        INT NOT NULL DEFAULT 0,
  CreatedTS              DATETIME NULL,
  LastProcessedTimeStamp DATETIME NULL,
  LastDownloadTimeStamp  DATETIME NULL,
  LastShiftAnalysis_TS   DATETIME NULL,
  WeekHoliday            VARCHAR(7) NOT NULL DEFAULT '',   -- weekly offs, one digit per day, Sunday=1..Saturday=7, e.g. '17'
  PWOSFlag               INT NOT NULL DEFAULT 0,
  DOO                    INT NOT NULL DEFAULT 0,            -- days of operation per week
  BranchShift_Id         INT NULL,                          -- the branch's default shift (tblShift.Id)
  MaxContractHours       INT NOT NULL DEFAULT 0,
  OperationInTime        DATETIME NULL,                     -- 1900-01-01 HH:mm
  OperationOutTime       DATETIME NULL,
  Is24Hours              INT NOT NULL DEFAULT 0,
  InTimeRoundOff         INT NOT NULL DEFAULT 0,
  OutTimeRoundOff        INT NOT NULL DEFAULT 0,
  OTRoundOff             INT NOT NULL DEFAULT 0,
  InTimeRoundOffStatus   VARCHAR(50) NOT NULL DEFAULT '',   -- round-off kind: 'CustomIn', 'CustomIn2', 'Round to shift', 'Upper', 'Lower', ...
  OutTimeRoundOffStatus  VARCHAR(50) NOT NULL DEFAULT '',   -- 'Custom', 'CustomOut2', 'Round to shift', 'Upper', 'Lower', ...
  OTRoundOffStatus       VARCHAR(50) NOT NULL DEFAULT '',
  InGraceTime            INT NOT NULL DEFAULT 0,
  OutGraceTime           INT NOT NULL DEFAULT 0,
  EarlyLateGrace         INT NOT NULL DEFAULT 0
) ENGINE=InnoDB DEFAULT CHARSET=utf8mb4;

CREATE TABLE IF NOT EXISTS tblJobRole (
  Id          INT NOT NULL AUTO_INCREMENT PRIMARY KEY,
  Name        VARCHAR(100) NOT NULL DEFAULT '',
  HHAllowed   INT NOT NULL DEFAULT 0,                        -- holiday hours allowed
  IgnoreBreak INT NOT NULL DEFAULT 0
) ENGINE=InnoDB DEFAULT CHARSET=utf8mb4;

CREATE TABLE IF NOT EXISTS tblEmployee (
  Id               INT NOT NULL AUTO_INCREMENT PRIMARY KEY,
  Emp_Code         VARCHAR(50)  NOT NULL DEFAULT '',
  FirstName        VARCHAR(100) NOT NULL DEFAULT '',
  LastName         VARCHAR(100) NOT NULL DEFAULT '',
  Branch_Id        INT NOT NULL,
  Region_Id        INT NULL,
  Designation_Id   INT NULL,
  JobRole_Id       INT NULL,
  DefaultShift_Id  INT NULL,                                 -- falls back to the branch's BranchShift_Id
  DOJ              DATE NULL,
  DOL              DATE NULL,
  DOB              DATE NULL,
  Email            VARCHAR(200) NOT NULL DEFAULT '',
  HWApproveStatus  INT NOT NULL DEFAULT 0,
  PWDApproveStatus INT NOT NULL DEFAULT 0,
  IgnoreBreak      INT NOT NULL DEFAULT 0,
  IsActive         INT NOT NULL DEFAULT 1,
  KEY ix_emp_branch (Branch_Id)
) ENGINE=InnoDB DEFAULT CHARSET=utf8mb4;

-- Branch transfers.
CREATE TABLE IF NOT EXISTS tblEmpTransfer (
  Id            INT NOT NULL AUTO_INCREMENT PRIMARY KEY,
  EmpId         INT NOT NULL,
  Transfer_Date DATE NOT NULL,
  Old_BranchId  INT NOT NULL,
  New_BranchId  INT NOT NULL,
  KEY ix_tr_emp (EmpId, Transfer_Date)
) ENGINE=InnoDB DEFAULT CHARSET=utf8mb4;

-- Aux / multi-branch allocations: the employee also works at Branch_Id, punching there as DUID.
CREATE TABLE IF NOT EXISTS tblEmpMultiBranch (
  Id        INT NOT NULL AUTO_INCREMENT PRIMARY KEY,
  Emp_Id    INT NOT NULL,
  Branch_Id INT NOT NULL,
  DUID      INT NULL,                                        -- the employee's user id on that branch's devices
  FromDate  DATE NOT NULL,
  ToDate    DATE NOT NULL,
  KEY ix_mb_emp (Emp_Id)
) ENGINE=InnoDB DEFAULT CHARSET=utf8mb4;

-- Contracted hours per week for a period.
CREATE TABLE IF NOT EXISTS tblContractedHours (
  Id       INT NOT NULL AUTO_INCREMENT PRIMARY KEY,
  Emp_Id   INT NOT NULL,
  Hours    DOUBLE NOT NULL DEFAULT 0,
  FromDate DATE NOT NULL,
  ToDate   DATE NOT NULL,
  KEY ix_ch_emp (Emp_Id)
) ENGINE=InnoDB DEFAULT CHARSET=utf8mb4;

CREATE TABLE IF NOT EXISTS tblHoliday (
  Id          INT NOT NULL AUTO_INCREMENT PRIMARY KEY,
  Branch_Id   INT NULL,                                      -- NULL: every branch
  Region_Id   INT NULL,                                      -- NULL: every region
  HolidayDate DATE NOT NULL,
  Name        VARCHAR(200) NOT NULL DEFAULT '',
  KEY ix_hol_date (HolidayDate)
) ENGINE=InnoDB DEFAULT CHARSET=utf8mb4;

-- ---------------------------------------------------------------- shifts
CREATE TABLE IF NOT EXISTS tblShift (
  Id           INT NOT NULL AUTO_INCREMENT PRIMARY KEY,
  Name         VARCHAR(100) NOT NULL DEFAULT '',
  Branch_Id    INT NULL,
  InTime       DATETIME NOT NULL,                            -- 1900-01-01 HH:mm:ss
  OutTime      DATETIME NOT NULL,
  PlusDay      INT NOT NULL DEFAULT 0,                       -- 1: ends on the next day
  IsWPShift    INT NOT NULL DEFAULT 1,                       -- one of the branch's variable (work-pattern) shifts
  Deduction_Id INT NULL,                                     -- tblDeductionRule.Deduction_Id
  MBreakMin    INT NOT NULL DEFAULT 0,                       -- manual break minutes
  KEY ix_shift_branch (Branch_Id)
) ENGINE=InnoDB DEFAULT CHARSET=utf8mb4;

-- Which shift a branch works on a given weekday (English day name).
CREATE TABLE IF NOT EXISTS tblBranchDayShift (
  Id        INT NOT NULL AUTO_INCREMENT PRIMARY KEY,
  Branch_Id INT NOT NULL,
  DayName   VARCHAR(20) NOT NULL,
  Shift_Id  INT NOT NULL,
  KEY ix_bds (Branch_Id, DayName)
) ENGINE=InnoDB DEFAULT CHARSET=utf8mb4;

CREATE TABLE IF NOT EXISTS tblShiftAllocation (
  Id         INT NOT NULL AUTO_INCREMENT PRIMARY KEY,
  Emp_Id     INT NOT NULL,
  Shift_Id   INT NOT NULL,
  Branch_Id  INT NULL,
  StartDate  DATE NOT NULL,
  EndDate    DATE NOT NULL,
  JobRole_Id INT NULL,
  KEY ix_sa_emp (Emp_Id, StartDate)
) ENGINE=InnoDB DEFAULT CHARSET=utf8mb4;

-- ---------------------------------------------------------------- punches
-- Device punches. VerifyMode: 'FP' fingerprint, 'PWD' password, 'HW' (hardware/card).
-- The FP procedures take FP only, FPPWD FP+PWD, FPHW FP+HW, the plain ones every mode.
CREATE TABLE IF NOT EXISTS tblAttendanceLog (
  Id         BIGINT NOT NULL AUTO_INCREMENT PRIMARY KEY,
  Emp_Id     INT NULL,
  DUID       INT NULL,                                       -- user id on the device (aux-branch reads)
  Branch_Id  INT NULL,
  Device_Id  INT NULL,
  TimeStamp  DATETIME NOT NULL,
  VerifyMode VARCHAR(10) NOT NULL DEFAULT 'FP',
  KEY ix_log_emp (Emp_Id, TimeStamp),
  KEY ix_log_duid (DUID, Branch_Id, TimeStamp)
) ENGINE=InnoDB DEFAULT CHARSET=utf8mb4;

CREATE TABLE IF NOT EXISTS tblMobileLog (
  Id        BIGINT NOT NULL AUTO_INCREMENT PRIMARY KEY,
  Emp_Id    INT NOT NULL,
  TimeStamp DATETIME NOT NULL,
  Mode      VARCHAR(10) NOT NULL DEFAULT '',
  KEY ix_mlog_emp (Emp_Id, TimeStamp)
) ENGINE=InnoDB DEFAULT CHARSET=utf8mb4;

-- ---------------------------------------------------------------- attendance results
CREATE TABLE IF NOT EXISTS tblAttendanceRegister (
  id                INT NOT NULL AUTO_INCREMENT PRIMARY KEY,
  Employee_ID       INT NOT NULL,
  Attendance_Date   DATE NOT NULL,
  AttStatus         INT NOT NULL,                            -- tblAttendanceStatus.Id
  Branch_Id         INT NOT NULL,
  Late_Early_Status INT NULL DEFAULT 0,
  IsAux             INT NOT NULL DEFAULT 0,                  -- written for an aux branch
  CreatedOn         DATETIME NOT NULL DEFAULT CURRENT_TIMESTAMP,
  KEY ix_ar_emp (Employee_ID, Attendance_Date)
) ENGINE=InnoDB DEFAULT CHARSET=utf8mb4;

-- Time records (in/out pairs). A missing in or out time is stored as 1900-01-01 00:00:00
-- (the callers convert every time and test for that value), never NULL.
-- Valid_Entry: 0 as the process found it, 1 confirmed.
-- ChangeStatus_Id: 0 stored by a process run; 1/2 stored by a reprocess / leave reprocess;
--   10/11 kept by a reprocess; 3 (reprocess) and 4 (leave reprocess) = reset before re-store:
--   the row is stale and no longer read as a current record; 8 = deleted by a user (kept, and
--   read by the processed-record lists so that it is not stored again, but not counted as valid).
CREATE TABLE IF NOT EXISTS tblTimeRecord (
  id              INT NOT NULL AUTO_INCREMENT PRIMARY KEY,
  Employee_id     INT NOT NULL,
  AttReg_Id       INT NOT NULL DEFAULT 0,
  Shift_id        INT NOT NULL DEFAULT 0,
  Date            DATE NOT NULL,
  InTime          DATETIME NOT NULL DEFAULT '1900-01-01 00:00:00',
  OutTime         DATETIME NOT NULL DEFAULT '1900-01-01 00:00:00',
  Defaulter       INT NOT NULL DEFAULT 0,
  Approved        INT NOT NULL DEFAULT 0,
  Remark          VARCHAR(500) NOT NULL DEFAULT '',
  Valid_Entry     INT NOT NULL DEFAULT 0,
  ChangeStatus_Id INT NOT NULL DEFAULT 0,
  Branch_ID       INT NOT NULL DEFAULT 0,
  IsManual        INT NOT NULL DEFAULT 0,                    -- entered by hand, not from punches
  CreatedOn       DATETIME NOT NULL DEFAULT CURRENT_TIMESTAMP,
  KEY ix_tr_emp (Employee_id, Date),
  KEY ix_tr_att (AttReg_Id)
) ENGINE=InnoDB DEFAULT CHARSET=utf8mb4;

-- Time records matched to a shift (shift analysis). RInTime/ROutTime: rounded times.
CREATE TABLE IF NOT EXISTS tblShiftTimeRecord (
  id          INT NOT NULL AUTO_INCREMENT PRIMARY KEY,
  Employee_id INT NOT NULL,
  AttReg_Id   INT NOT NULL DEFAULT 0,
  ShiftId     INT NOT NULL DEFAULT 0,
  Date        DATE NOT NULL,
  InTime      DATETIME NOT NULL DEFAULT '1900-01-01 00:00:00',
  OutTime     DATETIME NOT NULL DEFAULT '1900-01-01 00:00:00',
  Defaulter   INT NOT NULL DEFAULT 0,
  Approved    INT NOT NULL DEFAULT 0,
  Remark      VARCHAR(500) NOT NULL DEFAULT '',
  Branch_ID   INT NOT NULL DEFAULT 0,
  RInTime     DATETIME NOT NULL DEFAULT '1900-01-01 00:00:00',
  ROutTime    DATETIME NOT NULL DEFAULT '1900-01-01 00:00:00',
  KEY ix_str_emp (Employee_id, Date),
  KEY ix_str_att (AttReg_Id)
) ENGINE=InnoDB DEFAULT CHARSET=utf8mb4;

-- Breaks inside a shift time record (ShiftTR_Id = tblShiftTimeRecord.id).
CREATE TABLE IF NOT EXISTS tblBreakTimeRecord (
  id         INT NOT NULL AUTO_INCREMENT PRIMARY KEY,
  ShiftTR_Id INT NOT NULL,
  Break_id   INT NOT NULL DEFAULT 0,
  BreakOut   DATETIME NOT NULL DEFAULT '1900-01-01 00:00:00',
  BreakIn    DATETIME NOT NULL DEFAULT '1900-01-01 00:00:00',
  Defaulter  INT NOT NULL DEFAULT 0,
  KEY ix_btr_str (ShiftTR_Id)
) ENGINE=InnoDB DEFAULT CHARSET=utf8mb4;

-- Total hours per attendance register row, variable pattern.
CREATE TABLE IF NOT EXISTS tblAttTotalHours (
  id         INT NOT NULL AUTO_INCREMENT PRIMARY KEY,
  AttReg_Id  INT NOT NULL,
  Branch_Id  INT NOT NULL,
  TotalHours DOUBLE NOT NULL DEFAULT 0,
  BreakHours DOUBLE NOT NULL DEFAULT 0,
  KEY ix_ath_att (AttReg_Id)
) ENGINE=InnoDB DEFAULT CHARSET=utf8mb4;

-- Total hours per attendance register row, shift pattern.
CREATE TABLE IF NOT EXISTS tblShAttTotalHours (
  id            INT NOT NULL AUTO_INCREMENT PRIMARY KEY,
  AttReg_Id     INT NOT NULL,
  Branch_Id     INT NOT NULL,
  ActualHours   DOUBLE NOT NULL DEFAULT 0,
  Early_DeHours DOUBLE NOT NULL DEFAULT 0,
  Late_DeHours  DOUBLE NOT NULL DEFAULT 0,
  DeductedHour  DOUBLE NOT NULL DEFAULT 0,
  BreakHours    DOUBLE NOT NULL DEFAULT 0,
  IsDefault     INT NOT NULL DEFAULT 0,
  KEY ix_sth_att (AttReg_Id)
) ENGINE=InnoDB DEFAULT CHARSET=utf8mb4;

-- Earned (and contracted earned) hours per employee and date.
CREATE TABLE IF NOT EXISTS tblEmpEarnHour (
  Id            INT NOT NULL AUTO_INCREMENT PRIMARY KEY,
  Emp_Id        INT NOT NULL,
  AttDate       DATE NOT NULL,
  EarnedHour    DOUBLE NOT NULL DEFAULT 0,
  ConEarnHours  DOUBLE NOT NULL DEFAULT 0,
  StatusCode    INT NOT NULL DEFAULT 0,
  CalculateUpTo DATETIME NULL,
  KEY ix_eh_emp (Emp_Id, AttDate)
) ENGINE=InnoDB DEFAULT CHARSET=utf8mb4;

-- Weekly totals per employee (WeekEnd = last day of the week).
CREATE TABLE IF NOT EXISTS tblEmpWeekTotal (
  Id             INT NOT NULL AUTO_INCREMENT PRIMARY KEY,
  Emp_Id         INT NOT NULL,
  WeekEnd        DATE NOT NULL,
  TotalHour      DOUBLE NOT NULL DEFAULT 0,
  TotalEarnHours DOUBLE NOT NULL DEFAULT 0,
  ConEarnHour    DOUBLE NOT NULL DEFAULT 0,
  KEY ix_wt_emp (Emp_Id, WeekEnd)
) ENGINE=InnoDB DEFAULT CHARSET=utf8mb4;

-- Earned-leave balance per employee.
CREATE TABLE IF NOT EXISTS tblEmpEarnLeave (
  Emp_Id             INT NOT NULL PRIMARY KEY,
  TotalEarns_Hours   DOUBLE NOT NULL DEFAULT 0,
  TotalConEarn_Hours DOUBLE NOT NULL DEFAULT 0,
  Allocate_Hours     DOUBLE NOT NULL DEFAULT 0,
  Spent_Hours        DOUBLE NOT NULL DEFAULT 0,
  ActualEarn_Hours   DOUBLE NOT NULL DEFAULT 0,
  UpdatedOn          DATETIME NULL
) ENGINE=InnoDB DEFAULT CHARSET=utf8mb4;

-- Employees already processed for a date.
CREATE TABLE IF NOT EXISTS tblProcessEmployee (
  Id          INT NOT NULL AUTO_INCREMENT PRIMARY KEY,
  Emp_Id      INT NOT NULL,
  ProcessDate DATE NOT NULL,
  KEY ix_pe (Emp_Id, ProcessDate)
) ENGINE=InnoDB DEFAULT CHARSET=utf8mb4;

-- ---------------------------------------------------------------- leave
CREATE TABLE IF NOT EXISTS tblLeaveType (
  Id          INT NOT NULL AUTO_INCREMENT PRIMARY KEY,
  Name        VARCHAR(100) NOT NULL DEFAULT '',
  IsEarnLeave INT NOT NULL DEFAULT 0
) ENGINE=InnoDB DEFAULT CHARSET=utf8mb4;

-- Leave applications. Status 1 = approved. Leave_id = tblLeaveType.Id.
CREATE TABLE IF NOT EXISTS tblLeaveApplication (
  Id          INT NOT NULL AUTO_INCREMENT PRIMARY KEY,
  Employee_id INT NOT NULL,
  Leave_id    INT NOT NULL,
  FromDate    DATE NOT NULL,
  ToDate      DATE NOT NULL,
  IsHalfDay   INT NOT NULL DEFAULT 0,
  Status      INT NOT NULL DEFAULT 1,
  KEY ix_la_emp (Employee_id, FromDate)
) ENGINE=InnoDB DEFAULT CHARSET=utf8mb4;

-- Days allocated to an employee per leave type.
CREATE TABLE IF NOT EXISTS tblEmployeeLeave (
  Id             INT NOT NULL AUTO_INCREMENT PRIMARY KEY,
  Emp_Id         INT NOT NULL,
  Leave_Id       INT NOT NULL,
  Allocated_Days DOUBLE NOT NULL DEFAULT 0,
  KEY ix_el (Emp_Id, Leave_Id)
) ENGINE=InnoDB DEFAULT CHARSET=utf8mb4;

CREATE TABLE IF NOT EXISTS tblLeaveCalculation (
  id              INT NOT NULL AUTO_INCREMENT PRIMARY KEY,
  Leave_Id        INT NOT NULL,                          -- tblLeaveType.Id
  Calc_Percentage DOUBLE NOT NULL DEFAULT 0,
  EffectiveFrom   DATE NOT NULL
) ENGINE=InnoDB DEFAULT CHARSET=utf8mb4;

CREATE TABLE IF NOT EXISTS tblLeaveCalcLog (
  Id          INT NOT NULL AUTO_INCREMENT PRIMARY KEY,
  Leave_Id    INT NOT NULL,
  Calc_Status INT NOT NULL DEFAULT 0,
  Old_Value   DOUBLE NOT NULL DEFAULT 0,
  New_Value   DOUBLE NOT NULL DEFAULT 0,
  FromDate    DATE NULL,
  ToDate      DATE NULL,
  CreatedOn   DATETIME NOT NULL DEFAULT CURRENT_TIMESTAMP
) ENGINE=InnoDB DEFAULT CHARSET=utf8mb4;

-- Day values of leave, per date, per week, and the employee's total per leave type.
CREATE TABLE IF NOT EXISTS tblDateWiseDayCalc (
  Id       INT NOT NULL AUTO_INCREMENT PRIMARY KEY,
  Emp_Id   INT NOT NULL,
  Leave_Id INT NOT NULL,
  AttDate  DATE NOT NULL,
  DayValue DOUBLE NOT NULL DEFAULT 0,
  KEY ix_dwdc (Emp_Id, Leave_Id, AttDate)
) ENGINE=InnoDB DEFAULT CHARSET=utf8mb4;

CREATE TABLE IF NOT EXISTS tblWeekWiseDayCalc (
  Id        INT NOT NULL AUTO_INCREMENT PRIMARY KEY,
  Emp_Id    INT NOT NULL,
  Leave_Id  INT NOT NULL,
  WeekEnd   DATE NOT NULL,
  WeekValue DOUBLE NOT NULL DEFAULT 0,
  KEY ix_wwdc (Emp_Id, Leave_Id, WeekEnd)
) ENGINE=InnoDB DEFAULT CHARSET=utf8mb4;

-- Earned-leave system per branch: percentage and working hours for a period.
CREATE TABLE IF NOT EXISTS tblEarnLeaveSystem (
  Id                   INT NOT NULL AUTO_INCREMENT PRIMARY KEY,
  Branch_Id            INT NOT NULL,
  EarnLeave_Percentage DOUBLE NOT NULL DEFAULT 0,
  Working_Hour         DOUBLE NOT NULL DEFAULT 0,
  FromDate             DATE NOT NULL,
  ToDate               DATE NULL                           -- NULL: still in force
) ENGINE=InnoDB DEFAULT CHARSET=utf8mb4;

-- Earned-leave percentage per region from a date.
CREATE TABLE IF NOT EXISTS tblRegionEarnLeave (
  Id                  INT NOT NULL AUTO_INCREMENT PRIMARY KEY,
  Region_Id           INT NOT NULL,
  EarnLeavePersentage DOUBLE NOT NULL DEFAULT 0,
  WorkingHours        DOUBLE NOT NULL DEFAULT 0,
  FromDate            DATE NOT NULL
) ENGINE=InnoDB DEFAULT CHARSET=utf8mb4;

-- ---------------------------------------------------------------- rules
-- Deduction rules; IsDefault = 1 rows form the default rule set.
CREATE TABLE IF NOT EXISTS tblDeductionRule (
  Id               INT NOT NULL AUTO_INCREMENT PRIMARY KEY,
  Deduction_Id     INT NOT NULL,
  UpFrom           INT NOT NULL DEFAULT 0,
  UpTo             INT NOT NULL DEFAULT 0,
  Rule_Type        VARCHAR(20) NOT NULL DEFAULT '',      -- 'Late' or 'Early'
  Deduction_In_Min INT NOT NULL DEFAULT 0,
  IsDefault        INT NOT NULL DEFAULT 0
) ENGINE=InnoDB DEFAULT CHARSET=utf8mb4;

CREATE TABLE IF NOT EXISTS tblAgeGroup (
  Id      INT NOT NULL AUTO_INCREMENT PRIMARY KEY,
  FromAge INT NOT NULL DEFAULT 0,
  ToAge   INT NOT NULL DEFAULT 200
) ENGINE=InnoDB DEFAULT CHARSET=utf8mb4;

-- Break rules by hours worked (and age group).
CREATE TABLE IF NOT EXISTS tblBreakRule (
  id              INT NOT NULL AUTO_INCREMENT PRIMARY KEY,
  AgeId           INT NULL,
  FromEmpHourWork INT NOT NULL DEFAULT 0,
  ToEmpHourWork   INT NOT NULL DEFAULT 0,
  Paid            INT NOT NULL DEFAULT 0,
  UnPaid          INT NOT NULL DEFAULT 0
) ENGINE=InnoDB DEFAULT CHARSET=utf8mb4;

-- Late/early actions raised on an attendance row.
CREATE TABLE IF NOT EXISTS tblLateEarlyAction (
  id         INT NOT NULL AUTO_INCREMENT PRIMARY KEY,
  AttRegId   INT NOT NULL,
  Noti_Id    INT NOT NULL DEFAULT 0,
  AttFlag    INT NOT NULL DEFAULT 0,
  RequestFor INT NOT NULL DEFAULT 0,
  RequestOn  DATETIME NULL,
  Status     INT NOT NULL DEFAULT 0,
  KEY ix_lea_att (AttRegId)
) ENGINE=InnoDB DEFAULT CHARSET=utf8mb4;

-- Who approves notifications: employees of AppDesignation_Id approve for Designation_Id
-- (NULL Branch_Id: every branch; IsDefault = 1: the default rule).
CREATE TABLE IF NOT EXISTS tblNotiApprovalRule (
  Id                INT NOT NULL AUTO_INCREMENT PRIMARY KEY,
  Branch_Id         INT NULL,
  Designation_Id    INT NULL,
  AppDesignation_Id INT NOT NULL,
  IsDefault         INT NOT NULL DEFAULT 0
) ENGINE=InnoDB DEFAULT CHARSET=utf8mb4;

-- ---------------------------------------------------------------- notifications, URLs, errors
CREATE TABLE IF NOT EXISTS tblNotification (
  Id        INT NOT NULL AUTO_INCREMENT PRIMARY KEY,
  URL       VARCHAR(1000) NOT NULL DEFAULT '',
  Message   TEXT NULL,
  REmpId    INT NOT NULL DEFAULT 0,
  EmpId     INT NOT NULL DEFAULT 0,
  NotiType  INT NOT NULL DEFAULT 0,
  Module    VARCHAR(100) NOT NULL DEFAULT '',
  RefId     INT NOT NULL DEFAULT 0,
  CreatedOn DATETIME NULL
) ENGINE=InnoDB DEFAULT CHARSET=utf8mb4;

CREATE TABLE IF NOT EXISTS tblActionURL (
  Id      INT NOT NULL AUTO_INCREMENT PRIMARY KEY,
  URLType VARCHAR(100) NOT NULL,
  URL     VARCHAR(1000) NOT NULL DEFAULT '',
  UNIQUE KEY ux_url_type (URLType)
) ENGINE=InnoDB DEFAULT CHARSET=utf8mb4;

CREATE TABLE IF NOT EXISTS tblErrorLog (
  Id        BIGINT NOT NULL AUTO_INCREMENT PRIMARY KEY,
  AccountId INT NOT NULL DEFAULT 0,
  Message   TEXT NULL,
  LoggedOn  DATETIME NOT NULL DEFAULT CURRENT_TIMESTAMP
) ENGINE=InnoDB DEFAULT CHARSET=utf8mb4;
