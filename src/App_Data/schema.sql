CREATE TABLE useraccounts (userid varchar(100) PRIMARY KEY);
CREATE TABLE securityadminroles (userid varchar(100) REFERENCES useraccounts, role varchar(100), PRIMARY KEY (userid, role));
CREATE TABLE passwordlists (listid serial PRIMARY KEY, name varchar(100) NOT NULL, private boolean NOT NULL);
CREATE TABLE permissions (listid int REFERENCES passwordlists, userid varchar(100) REFERENCES useraccounts,
  permission varchar(6) NOT NULL CHECK (permission IN ('Admin', 'Modify', 'View')), PRIMARY KEY (listid, userid));
CREATE TABLE importerrors (id serial PRIMARY KEY, userid varchar(100), importtype varchar(50), message text);
