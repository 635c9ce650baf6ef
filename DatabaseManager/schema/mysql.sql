/* Baseline schema at version 0 (MySQL / MariaDB with lower_case_table_names=1). CDatabaseManager's
   upgrade steps take it to the current version. Load it into the database "tanda", e.g.:
   mysql -h tanda -u root tanda < mysql.sql (see README). Booleans are char(1) '0'/'1'. */
create table settingsnum (settingname varchar(50) not null primary key, setting integer);
create table settingsstring (settingname varchar(50) not null primary key, setting varchar(255));
create table readers (id integer not null auto_increment primary key, headnumber integer,
  readername varchar(50), description varchar(100), internalheadnumber integer, iscontroller char(1),
  areafromiddoor1 integer, areatoiddoor1 integer, relay1time integer, door1openallowedtime integer,
  door1openprewarntime integer, door1openalarmtime integer, door1forcedalarmtime integer,
  buzzerontag char(1), frxfirepanic integer, onfirealarmopendoor char(1), smartswitchonchdline char(1),
  smartswitchonalarmline char(1), ondoor1openlocalalarm char(1), ondoor1openexternalalarm char(1),
  ondoor1forcedlocalalarm char(1), ondoor1forcedexternalalarm char(1), onfirealarmlocalalarm char(1),
  onfirealarmexternalalarm char(1), onpaniclocalalarm char(1), onpanicexternalalarm char(1),
  areafromiddoor2 integer, areatoiddoor2 integer, relay2time integer, door2openallowedtime integer,
  door2openprewarntime integer, door2openalarmtime integer, door2forcedalarmtime integer,
  controllerdoorsenseconfig integer, frxdoorselection integer, firedoorselection integer,
  ondoor2openexternalalarm char(1), ondoor2openlocalalarm char(1), ondoor2forcedexternalalarm char(1),
  ondoor2forcedlocalalarm char(1), relay1linkschannels integer, relay2linkschannels integer,
  lowvoltagealarmlevel integer, changed char(1), admintagclearsdoorforced char(1));
create table employees (id integer not null auto_increment primary key, lastname varchar(50),
  firstname varchar(50), knownas varchar(50), employeenumber varchar(50), jobtitle varchar(50),
  statusid integer, siteid integer, unitid integer, costcodeid integer);
create table emptags (tagno bigint not null primary key, empid integer, tagrights integer,
  identitynumber integer, tagindex integer, deleted char(1), currentapblevel integer, changed char(1),
  suspended char(1), onefreeapbgo char(1));
create table tagsreaders (tagno bigint not null, readerid integer not null, access char(1),
  limitedusescounter integer, apblevel integer, apbenabled char(1), limitedusesenabled char(1),
  apbinout char(1), apbstructuredfreefall char(1), controllerrelay integer, offlineassociation char(1),
  timedapbenabled char(1), timedapbtime datetime, timelockenabled char(1), timelocktime datetime,
  primary key (tagno, readerid));
create table tagscounters (tagno bigint not null, counternumber integer not null,
  countercurrentvalue integer, counterpreviousvalue integer, countername varchar(50),
  primary key (tagno, counternumber));
create table lasttransactions (tagno bigint not null, headnumber integer not null,
  transactiontime datetime, primary key (tagno, headnumber));
create table transactions (id integer not null auto_increment primary key, readerid integer,
  tagno bigint, transactiontime datetime, comments varchar(255), projectid integer, changed char(1),
  changedby integer, transferallowed char(1), error varchar(100), transactiontypeid integer,
  empid integer, emplastname varchar(50), empfirstname varchar(50), empknownas varchar(50),
  empno varchar(50), readerinternalheadnumber integer);
create view v_maxtxpertag (maxid, tagno) as select max(id), tagno from transactions group by tagno;
create table daysoftheweek (id integer not null primary key, dayname varchar(20));
create table timeperiods (id integer not null auto_increment primary key,
  timeperiodname varchar(50), description varchar(100), timein time, timeout time, dayofweekid integer);
create table areas (id integer not null auto_increment primary key, areaname varchar(50));
create table accessgroups (id integer not null auto_increment primary key,
  accessgroupname varchar(50), description varchar(100), disabled char(1));
create table accessgroupemp (id integer not null auto_increment primary key,
  accessgroupid integer, empid integer);
create table access (id integer not null auto_increment primary key, areaid integer,
  accessgroupid integer, timeperiodid integer);
create table tagrights (id integer not null auto_increment primary key, rightsname varchar(50));
create table status (id integer not null auto_increment primary key, status varchar(50));
create table sites (id integer not null auto_increment primary key, sitename varchar(50));
create table units (id integer not null auto_increment primary key, unitname varchar(50),
  siteid integer, description varchar(100));
create table costcodes (id integer not null auto_increment primary key, costcode varchar(50));
create table nodes (id integer not null auto_increment primary key, nodename varchar(50));
create table projects (id integer not null auto_increment primary key, projectname varchar(50));
create table usertemplates (id integer not null auto_increment primary key,
  usertemplatename varchar(50));
create table userrightsemployees (id integer not null auto_increment primary key,
  usertemplateid integer, empid integer);
insert into daysoftheweek values (1, 'Sunday');
insert into daysoftheweek values (2, 'Monday');
insert into daysoftheweek values (3, 'Tuesday');
insert into daysoftheweek values (4, 'Wednesday');
insert into daysoftheweek values (5, 'Thursday');
insert into daysoftheweek values (6, 'Friday');
insert into daysoftheweek values (7, 'Saturday');
insert into daysoftheweek values (8, 'Every Day');
insert into daysoftheweek values (9, 'Week Days');
insert into daysoftheweek values (10, 'Weekend Days');
