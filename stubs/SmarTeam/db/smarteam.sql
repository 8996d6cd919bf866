-- Stand-in for the SmarTeam host's own database tables (class registry, users, groups, states,
-- lookups, operations, sequences, workflow). The SmarTeam stand-in library (stubs/SmarTeam) keeps
-- its data here, in PostgreSQL 15 with orafce; db/start loads this file, then db/schema.sql.
--
-- How the stand-in is wired (read this before writing db/schema.sql):
-- * Connection: programs read the Npgsql connection string from SmTeam32.ini (stubs/SmarTeam/SmTeam32.ini,
--   key ConnectionString, copied beside every program that references the stand-in). The web site reads it
--   from web.config appSettings key "SmarTeam.ConnectionString"; the web session host logs in the user named by
--   appSettings "SmarTeam.UserLogin" / "SmarTeam.UserPassword".
-- * The product's settings file db/Ds.Bpc.SmartProject.config is found by ConfigurationHelper as follows:
--   the path in appSettings key "SmarTeam.ConfigFile" of the program's .config or the site's web.config,
--   relative to the program's (site's) folder; else the file "Ds.Bpc.SmartProject.config" beside the program
--   or in its bin folder (the stand-in's build copies db/Ds.Bpc.SmartProject.config there); else
--   db/Ds.Bpc.SmartProject.config in the nearest folder above the program. Format:
--   <configuration><add key="PMS_CLASS" value="..."/>...</configuration>; any element with key/value
--   attributes counts, wherever it sits; every configuration set URI reads the same keys.
-- * Classes: one row in sm_class each. Class ids 1-99 are the stand-in's (below); the product uses 100 and up.
--   A class's objects live in its table_name; a subclass shares its super class's table, and its objects there
--   are told apart by the CLASS_ID column (the stand-in filters on the class and its subclasses).
--   Attributes are the table's columns (lower case, unquoted). Every object table: class_id integer, object_id
--   integer (from sm_object_id_seq) + attributes. Every link table: class_id, object_id, class_id1, object_id1
--   (parent / left), class_id2, object_id2 (child / right) + link attributes.
--   FillDefaults gives a new object its columns' defaults, REVISION "a" (the first revision) and STATE "New".
-- * Link classes: sm_link_rule says which classes a link class joins (class_id1 = parent / left side,
--   class_id2 = child / right side; a rule for a super class covers its subclasses). A link class with
--   hierarchical = true is a tree link (LinkToParentEx, RetrieveChildren, DefaultHierachicalClassId,
--   ObjectTree.GetChildClasses); the others are used when code links with link class 0 (LinkOneLevelEx,
--   AddToDesktopEx) by finding the one rule that fits the two classes.
--   A link table may name its sides PAR_CLASS_ID / PAR_OBJECT_ID and SON_CLASS_ID / SON_OBJECT_ID instead of
--   (or as well as) CLASS_ID1 / OBJECT_ID1 and CLASS_ID2 / OBJECT_ID2 (e.g. PMS_TREE as the WBS tree link
--   class's table): the stand-in writes every one of these columns the table has, and reads whichever exists.
-- * Lookups: a lookup class (class_kind 'LOOKUP') is a table with object_id, class_id, tdm_name (the unique
--   name) and description (the display name; where there is no tdm_name column, description is the unique name
--   too). An attribute that refers to a lookup or another class (e.g. a link class's CN_LINK_TYPE) gets a row in
--   sm_attribute (Attributes("X").ReferencedClassId).
-- * States: the class "State" (table state: object_id, tdm_name, value_order). Rows below; objects' STATE
--   column holds a state's object_id (3 Released, 4 Obsolete, as the code reads them).
-- * Sequences: rows of sm_sequence (ObjectStore.Sequences.ItemByName(name).IncrementGlobal adds 1 and returns it).
-- * Users: table users (class "Users"), columns below; login checks login and user_password (md5 of the
--   password). Product attributes (cn_korean_name, cn_daily_rate, cn_skill_category1 ...) are added with
--   ALTER TABLE users ADD COLUMN in db/schema.sql. Groups: auth_groups + user_group (the product's groups,
--   e.g. 'Project Manager', are rows in schema.sql only where the code needs them).
-- * Operations: sm_operation (name, optional class, user-defined flag); sm_operation_grant gives an
--   operation to a group; an admin user (users.user_admin) may do everything.
-- * Workflow (SmartFlow): tdm_sf_process (class "Flow Process"), tdm_sf_procs_cont (link process -> attached
--   objects, class "Flow Process Content"), tdm_sf_node (nodes of a process; status 'WORKING' marks the current
--   ones), tdm_sf_node_user (who acts on a node), tdm_sf_arc (a response leading from one node to another).
-- * Database type reported: Oracle (2). Each statement the code hands over runs in its own transaction.

create table sm_class (
  class_id       integer primary key,
  class_name     varchar(100) not null unique,   -- the name the code asks for (SmClassByName)
  table_name     varchar(100) not null,          -- TableName: the table that holds its objects; a subclass shares its super class's table
  super_class_id integer,                        -- null for a root class
  class_kind     varchar(10) not null default 'OBJECT',  -- OBJECT, LINK or LOOKUP
  hierarchical   boolean not null default false  -- LINK only: a tree link class
);
create sequence sm_object_id_seq;               -- OBJECT_IDs of every object and link row

create table sm_link_rule (
  link_class_id integer not null,               -- a LINK class
  class_id1     integer not null,               -- parent / left side (or a super class of it)
  class_id2     integer not null,               -- child / right side (or a super class of it)
  primary key (link_class_id, class_id1, class_id2)
);

create table sm_attribute (
  class_id            integer not null,
  attribute_name      varchar(100) not null,    -- column name, lower case
  referenced_class_id integer not null,         -- the lookup (or object) class its values refer to
  primary key (class_id, attribute_name)
);

create table sm_sequence (
  sequence_name varchar(100) primary key,
  current_value integer not null default 0
);

create table users (
  class_id       integer not null default 1,
  object_id      integer primary key,
  login          varchar(50) not null unique,
  user_password  varchar(50),                   -- md5 of the password
  first_name     varchar(50),
  last_name      varchar(50),
  user_title     varchar(50),
  user_division  varchar(100) default ' ',      -- one blank for none, which the division lists show as 'Others'
  user_phone     varchar(50),
  user_email     varchar(100),
  user_admin     boolean not null default false
);

create table auth_groups (
  class_id   integer not null default 0,
  object_id  integer primary key,
  group_name varchar(100) not null unique
);
create table user_group (
  usr_object_id integer not null,
  grp_object_id integer not null,
  primary key (usr_object_id, grp_object_id)
);

create table state (
  class_id    integer not null default 2,
  object_id   integer primary key,
  tdm_name    varchar(50) not null,
  description varchar(100),
  value_order integer
);

create table sm_operation (
  operation_id   integer primary key,
  operation_name varchar(100) not null,
  class_id       integer,                       -- null: every class
  user_defined   boolean not null default false
);
create table sm_operation_grant (
  operation_id  integer not null,
  grp_object_id integer not null,
  primary key (operation_id, grp_object_id)
);

create table tdm_sf_process (
  class_id        integer not null default 3,
  object_id       integer primary key,
  tdm_name        varchar(100),
  tdm_description varchar(250)
);
create table tdm_sf_procs_cont (
  class_id   integer not null default 4,
  object_id  integer primary key,
  class_id1  integer not null,                  -- the process
  object_id1 integer not null,
  class_id2  integer not null,                  -- an object attached to it
  object_id2 integer not null
);
create table tdm_sf_node (
  object_id         integer primary key,
  process_object_id integer not null,
  tdm_name          varchar(100) not null,
  node_status       varchar(10) not null default 'WAITING'   -- WAITING, WORKING or DONE
);
create table tdm_sf_node_user (
  node_object_id integer not null,
  usr_object_id  integer not null,
  primary key (node_object_id, usr_object_id)
);
create table tdm_sf_arc (
  from_node_id  integer not null,
  to_node_id    integer not null,
  response_name varchar(100) not null,
  reject        boolean not null default false
);

insert into sm_class (class_id, class_name, table_name, class_kind) values
  (1, 'Users', 'users', 'OBJECT'),
  (2, 'State', 'state', 'LOOKUP'),
  (3, 'Flow Process', 'tdm_sf_process', 'OBJECT'),
  (4, 'Flow Process Content', 'tdm_sf_procs_cont', 'LINK');
insert into sm_link_rule values (4, 3, 1);

insert into state (object_id, tdm_name, value_order) values
  (1, 'New', 1), (2, 'Checked In', 2), (3, 'Released', 4), (4, 'Obsolete', 5), (5, 'Checked Out', 3);

insert into sm_operation (operation_id, operation_name) values
  (1, 'Add'), (2, 'Update'), (3, 'View'), (4, 'Delete'), (5, 'CHECKIN'), (6, 'APPROVE');

-- The one admin user (login admin, password admin), so a first login works.
insert into users (object_id, login, user_password, first_name, last_name, user_admin)
  values (nextval('sm_object_id_seq'), 'admin', md5('admin'), 'System', 'Administrator', true);
