-- tables of the jobs (SQL Server DDL; the XmlSvr stand-in runs it in SQLite as is)

-- login / logout records (common.Logging insertLog, updateLog, setLogout)
create table stl06 (userid nvarchar(20) not null default '', pgmid nvarchar(50) not null default '',
  indates int not null default 0, intimes int not null default 0, outtimes int not null default 0,
  pgmver nvarchar(200) not null default '', locip nvarchar(100) not null default '',
  locname nvarchar(200) not null default '', user_agent nvarchar(100) not null default '');

-- log text (common.TextValues writeLogItem), no key: rows must not collide
create table stl07 (userid nvarchar(20) not null default '', pgmid nvarchar(50) not null default '',
  transdate int not null default 0, transtime int not null default 0, seq1 bigint not null default 0,
  content1 nvarchar(4000) not null default '');

-- messages (common.Messages readMessage*)
create table stl12 (msgkind int not null default 0, grpid int not null default 0,
  content1 nvarchar(4000) not null default '', msgdt int not null default 0, msgtime int not null default 0,
  senduser nvarchar(50) not null default '', rmk1 nvarchar(500) not null default '',
  vlddt int not null default 0, vldtime int not null default 0);

-- report jobs (comDB.Json genODSFile)
create table stl13 (kinds int not null default 0, types int not null default 0, rptid bigint not null default 0,
  cycle int not null default 0, ymf int not null default 0, ymt int not null default 0,
  outmode int not null default 0, trsdate int not null default 0, trstime int not null default 0,
  procmk int not null default 0, fshtime int not null default 0, pages int not null default 0,
  parm1 nvarchar(200) not null default '', outcontent image, outfile nvarchar(500) not null default '',
  locname nvarchar(100) not null default '', sip nvarchar(100) not null default '');

-- per-user program settings (common.Settings getPgmValue / setPgmValue)
create table stl25 (userid nvarchar(20) not null default '', funid nvarchar(100) not null default '',
  trsdate int not null default 0, trstime int not null default 0, content1 nvarchar(4000) not null default '',
  primary key (userid, funid, trsdate, trstime));

-- batch-job progress (common.Logging insertProclog / updateProclog)
create table stl26 (seq1 bigint not null default 0, procmk int not null default 0, sendmk int not null default 0,
  userid nvarchar(20) not null default '', pgmid nvarchar(50) not null default '',
  procmsg nvarchar(4000) not null default '', trsdt int not null default 0, trstime int not null default 0,
  funid nvarchar(50) not null default '', ym int not null default 0, kinds int not null default 0,
  begindt int not null default 0, begintime int not null default 0, enddt int not null default 0,
  endtime int not null default 0, procparm nvarchar(4000) not null default '',
  transdate int not null default 0, transtime int not null default 0,
  primary key (seq1));

-- word-pair counts (comDB.SqlFilter)
create table stl29 (kinds int not null default 0, word1 nvarchar(100) not null default '',
  word2 nvarchar(100) not null default '', cnt int not null default 0,
  primary key (kinds, word1, word2));

-- users; row sys0 holds the SMTP server in email (addr|host[:port])
create table std10 (userid nvarchar(20) not null default '', username nvarchar(50) not null default '',
  email nvarchar(200) not null default '', errcnt int not null default 0,
  primary key (userid));

-- mail queue (comMail insertMail / sendMail)
create table stn11 (sendkind int not null default 0, sendmark int not null default 0,
  senddt int not null default 0, sendtime int not null default 0, sendseq int not null default 0,
  impmark int not null default 0, sendid nvarchar(20) not null default '',
  sendmail nvarchar(250) not null default '', sendnm nvarchar(250) not null default '',
  recmail nvarchar(250) not null default '', recnm nvarchar(250) not null default '',
  subject nvarchar(2000) not null default '', msgtext nvarchar(4000) not null default '',
  rettext nvarchar(2000) not null default '', retid nvarchar(20) not null default '',
  retdt int not null default 0, rettime int not null default 0, attachcnt int not null default 0,
  primary key (senddt, sendtime, sendseq));

-- mail attachments, content is base64 text
create table stn12 (sendkind int not null default 0, senddt int not null default 0,
  sendtime int not null default 0, sendseq int not null default 0, attachseq int not null default 0,
  filname nvarchar(250) not null default '', content ntext not null default '',
  primary key (senddt, sendtime, sendseq, attachseq));

-- units (comMail getMailIP)
create table stc01 (orgid nvarchar(20) not null default '', chiname nvarchar(100) not null default '',
  ipmail nvarchar(200) not null default '',
  primary key (orgid));

-- transaction dates read by comIO getDataFileCer
create table stc07 (transdate int not null default 0);
create table stc09 (trsdate bigint not null default 0);

-- program versions (gV01File, common.Messages downLoadFile)
create table stv01 (pgmid nvarchar(100) not null default '', ver nvarchar(50) not null default '',
  content1 image,
  primary key (pgmid, ver));
