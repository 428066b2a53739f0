-- The schema tpsms that the Credit Log report reads, and its row in reportlist.
CREATE DATABASE IF NOT EXISTS tpsms CHARACTER SET utf8mb4;

-- One row a recipient of a message send. scheduleid 0: an unscheduled send. MsgType 0: Standard,
-- else Unicode. issend 0: not sent yet, 1: sent, 2: failed.
CREATE TABLE IF NOT EXISTS tpsms.sms (
  id INT AUTO_INCREMENT PRIMARY KEY,
  scheduleid INT NOT NULL DEFAULT 0,
  PlanSendDate DATETIME NOT NULL,
  msg TEXT NOT NULL,
  MsgType TINYINT NOT NULL DEFAULT 0,
  recipient VARCHAR(50) NOT NULL,
  recipientid VARCHAR(50) NOT NULL DEFAULT '',
  issend TINYINT NOT NULL DEFAULT 0,
  datesent DATETIME NULL
);

CREATE TABLE IF NOT EXISTS tpsms.reportlist (
  ReportName VARCHAR(100) PRIMARY KEY,
  SqlString TEXT NOT NULL,
  TableName VARCHAR(100) NOT NULL,
  ReportPath VARCHAR(255) NOT NULL
);

-- A message send a row: outgoing is the recipients charged, one credit each.
REPLACE INTO tpsms.reportlist VALUES ('Credit Log List',
  'select scheduleid, PlanSendDate, msg, count(recipient) as outgoing, MsgType, coalesce(max(datesent), PlanSendDate) as datesent from tpsms.sms where date(PlanSendDate) between ?dateFrm and ?dateTo group by scheduleid, PlanSendDate, msg, MsgType order by PlanSendDate',
  'vCreditLog', 'Reports/rptCreditLog.rdlc');
