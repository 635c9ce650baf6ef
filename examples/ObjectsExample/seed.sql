/* Seed for the ObjectsExample (Firebird and MariaDB, on a version-0 database): a controller and
   one door, two employees and their tags. Tag 1002 is suspended, and that change is still to be
   sent to the controller, as is the controller's own record. */
insert into readers (headnumber, readername, relay1time, door1openallowedtime, lowvoltagealarmlevel, changed) values (0, 'Main controller', 3, 10, 97, '1');
insert into readers (headnumber, readername, relay1time, door1openallowedtime, lowvoltagealarmlevel, changed) values (1, 'Front door', 3, 10, 97, '0');
insert into employees (id, lastname, firstname, knownas, employeenumber) values (9, 'Smith', 'Anna', 'Annie', 'E9');
insert into employees (id, lastname, firstname, knownas, employeenumber) values (10, 'Jones', 'Ben', 'Ben', 'E10');
insert into emptags (tagno, empid, tagrights, identitynumber, tagindex, deleted, currentapblevel, changed, suspended, onefreeapbgo) values (289009420, 9, 0, 5, 5, '0', 0, '0', '0', '0');
insert into emptags (tagno, empid, tagrights, identitynumber, tagindex, deleted, currentapblevel, changed, suspended, onefreeapbgo) values (1002, 10, 0, 6, 6, '0', 0, '1', '1', '0');
insert into tagsreaders (tagno, readerid, access, limitedusescounter, apblevel, apbenabled, limitedusesenabled, apbinout, apbstructuredfreefall, controllerrelay, offlineassociation, timedapbenabled, timelockenabled) values (289009420, 1, '1', 0, 0, '0', '0', 'U', 'S', 1, '0', '0', '0');
insert into tagsreaders (tagno, readerid, access, limitedusescounter, apblevel, apbenabled, limitedusesenabled, apbinout, apbstructuredfreefall, controllerrelay, offlineassociation, timedapbenabled, timelockenabled) values (1002, 1, '1', 0, 0, '0', '0', 'U', 'S', 1, '0', '0', '0');
insert into tagscounters (tagno, counternumber, countercurrentvalue, counterpreviousvalue, countername) values (289009420, 1, 0, 0, 'Canteen');
commit;
