-- The product's database schema (SmartProject: projects, schedules and tasks, documents), for PostgreSQL 15
-- with orafce. db/start loads it after the SmarTeam stand-in's own tables (stubs/SmarTeam/db/smarteam.sql),
-- into whose registry it enters the product's classes, link rules, lookups and sequences.
-- The real names behind the keys the code asks for (PMS_CLASS, PMS_NAME, ...) are in db/Ds.Bpc.SmartProject.config.
-- Tables and columns are unquoted (lower case); the code's SQL reaches them in any case.
-- Ids are integer, measures numeric, dates timestamp; routine parameters are numeric and timestamp,
-- because the code passes doubles, integers and dates to them.

-- ---------------------------------------------------------------------------------------------------------
-- Projects: class "Projects" with the folders ("Project Group", PRJ_FOLDER_CLASS) and the projects
-- ("Project", PRJ_LEAF_CLASS and PRJ_CLASS). PRJ_ID tdm_id, PRJ_CODE cn_project_no, PRJ_NAME cn_project_nm,
-- PRJ_START cn_unt_syr, PRJ_END cn_unt_end.
create table tn_projects (
  class_id          integer not null,
  object_id         integer primary key,
  tdm_id            varchar(50),
  cn_project_no     varchar(50),
  cn_project_nm     varchar(250),
  cn_unt_syr        timestamp,
  cn_unt_end        timestamp,
  cn_oem_name       integer,                    -- a row of tn_oem_name
  cn_comment        varchar(2000),
  cn_project_comnt  varchar(2000)
);
-- The code joins the Projects table to the table of the leaf class (PRJ_LEAF_CLASS) to keep the projects and
-- leave the project groups out (ProjectList, ProjectStat, ProjectBasicInfo), so class "Project" holds its rows
-- of tn_projects through a view of its own (a simple view: the stand-in writes through it).
create view tn_project as select * from tn_projects where class_id = 102;

-- PMS: the super class of schedules and tasks (PMS_CLASS), one table for both. PMS_ID cn_pms_id,
-- PMS_NAME cn_pms_name. A negative CN_PROJECT_ID / CN_REF_PMS_ID means "not set yet" to the hooks.
create table tn_pms (
  class_id           integer not null,
  object_id          integer primary key,
  revision           varchar(10),
  par_revision       varchar(10),
  state              integer,
  cn_pms_id          varchar(50),
  cn_pms_name        varchar(250),
  cn_wbs_code        varchar(50),
  cn_plan_start      timestamp,
  cn_plan_end        timestamp,
  cn_result_start    timestamp,
  cn_result_end      timestamp,
  cn_term            numeric default 0,         -- working days, both ends counted
  cn_progress        numeric default 0,         -- percent
  cn_weight          numeric default 0,
  cn_cost            numeric default 0,
  cn_budget          numeric default 0,
  cn_labor_cost      numeric default 0,
  cn_additional_cost numeric default 0,
  cn_cost_type       varchar(50),
  cn_project_id      integer default -1,        -- the project's object_id
  cn_ref_pms_id      integer default -1,        -- the root schedule's object_id
  cn_is_leaf         boolean default true,
  cn_actual_req      numeric,
  user_object_id     integer,
  cn_comment_issue   varchar(2000),
  cn_comment_gm      varchar(2000),
  cn_comment_pl      varchar(2000),
  cn_comment_pm      varchar(2000),
  cn_comment_rnd     varchar(2000),
  -- a schedule's phase dates (pl, cd, pd, pa, pe, pp: the phases with WBS codes 1 to 6)
  cn_plan_pl_s timestamp, cn_plan_pl_e timestamp, cn_actual_pl_s timestamp, cn_actual_pl_e timestamp,
  cn_plan_cd_s timestamp, cn_plan_cd_e timestamp, cn_actual_cd_s timestamp, cn_actual_cd_e timestamp,
  cn_plan_pd_s timestamp, cn_plan_pd_e timestamp, cn_actual_pd_s timestamp, cn_actual_pd_e timestamp,
  cn_plan_pa_s timestamp, cn_plan_pa_e timestamp, cn_actual_pa_s timestamp, cn_actual_pa_e timestamp,
  cn_plan_pe_s timestamp, cn_plan_pe_e timestamp, cn_actual_pe_s timestamp, cn_actual_pe_e timestamp,
  cn_plan_pp_s timestamp, cn_plan_pp_e timestamp, cn_actual_pp_s timestamp, cn_actual_pp_e timestamp
);

-- Documents: class "Documents" (DOC_CLASS) with "Document Folder" (DOC_FOLDER_CLASS) and "Document".
-- DOC_ID tdm_id, DOC_NAME tdm_description.
create table tn_documents (
  class_id          integer not null,
  object_id         integer primary key,
  revision          varchar(10),
  par_revision      varchar(10),
  state             integer,
  tdm_id            varchar(50),
  tdm_description   varchar(250),
  cn_doc_prjcode    varchar(50),
  cn_doc_prjname    varchar(250),
  file_name         varchar(250) default '',    -- empty without a file: the document copy compares it with ""
  cad_ref_file_name varchar(250),
  directory         varchar(250),
  file_type         integer,                    -- a row of tn_file_type
  cn_security       boolean default false
);

-- Lookups: object_id, class_id, tdm_name (unique name), description (display name).
create table tn_file_type      (class_id integer not null, object_id integer primary key, tdm_name varchar(100), description varchar(100));
create table tn_link_type      (class_id integer not null, object_id integer primary key, tdm_name varchar(100), description varchar(100));
create table tn_oem_name       (class_id integer not null, object_id integer primary key, tdm_name varchar(100), description varchar(100));
create table tn_user_pms_role  (class_id integer not null, object_id integer primary key, tdm_name varchar(100), description varchar(100));

-- Admin settings (the licence check looks for TDMX_SUBJECT = 'LICENSE').
create table tdmx_admin_setting (
  class_id        integer not null,
  object_id       integer primary key,
  tdmx_subject    varchar(100),
  tdmx_value_long text
);

-- Link tables: left / parent side 1, right / child side 2. The tree links also name their sides
-- PAR_ / SON_, as the code's SQL reads them (the stand-in writes both).
create table tn_usr_prj_rel  (class_id integer not null, object_id integer primary key, class_id1 integer, object_id1 integer, class_id2 integer, object_id2 integer,
                              cn_link_type integer default 0); -- a row of tn_link_type; 0: no type yet, until
                                                               -- SetParticipants compares it with the role it gives
create table tn_pms_prj_rel  (class_id integer not null, object_id integer primary key, class_id1 integer, object_id1 integer, class_id2 integer, object_id2 integer);
create table tn_pms_doc_rel  (class_id integer not null, object_id integer primary key, class_id1 integer, object_id1 integer, class_id2 integer, object_id2 integer,
                              cn_weight numeric default 0);
create table tn_doc_prj_rel  (class_id integer not null, object_id integer primary key, class_id1 integer, object_id1 integer, class_id2 integer, object_id2 integer);
create table tn_pms_dep      (class_id integer not null, object_id integer primary key, class_id1 integer, object_id1 integer, class_id2 integer, object_id2 integer,
                              cn_weight numeric default 0);
create table tn_prj_tree     (class_id integer not null, object_id integer primary key, class_id1 integer, object_id1 integer, class_id2 integer, object_id2 integer);
create table pms_tree        (class_id integer not null, object_id integer primary key, class_id1 integer, object_id1 integer, class_id2 integer, object_id2 integer,
                              par_class_id integer, par_object_id integer, son_class_id integer, son_object_id integer);
create table tn_doc_tree     (class_id integer not null, object_id integer primary key, class_id1 integer, object_id1 integer, class_id2 integer, object_id2 integer,
                              par_class_id integer, par_object_id integer, son_class_id integer, son_object_id integer);

-- The schedule rows of tn_pms: the table of class "Schedule". The code joins it to the PMS table and reads
-- CN_COMMENT_ISSUE unqualified (ProjectScheduleInfo), so that column is the PMS table's alone: the stand-in writes a
-- schedule's CN_COMMENT_ISSUE there, in the table of its super class PMS.
-- A simple view, with tn_pms's defaults: the stand-in inserts, updates and deletes schedules through it.
create view tn_schedule as select class_id, object_id, revision, par_revision, state, cn_pms_id, cn_pms_name,
  cn_wbs_code, cn_plan_start, cn_plan_end, cn_result_start, cn_result_end, cn_term, cn_progress, cn_weight, cn_cost,
  cn_budget, cn_labor_cost, cn_additional_cost, cn_cost_type, cn_project_id, cn_ref_pms_id, cn_is_leaf, cn_actual_req,
  user_object_id, cn_comment_gm, cn_comment_pl, cn_comment_pm, cn_comment_rnd,
  cn_plan_pl_s, cn_plan_pl_e, cn_actual_pl_s, cn_actual_pl_e, cn_plan_cd_s, cn_plan_cd_e, cn_actual_cd_s, cn_actual_cd_e,
  cn_plan_pd_s, cn_plan_pd_e, cn_actual_pd_s, cn_actual_pd_e, cn_plan_pa_s, cn_plan_pa_e, cn_actual_pa_s, cn_actual_pa_e,
  cn_plan_pe_s, cn_plan_pe_e, cn_actual_pe_s, cn_actual_pe_e, cn_plan_pp_s, cn_plan_pp_e, cn_actual_pp_s, cn_actual_pp_e
  from tn_pms where class_id = 111;
alter table tn_schedule alter cn_term set default 0, alter cn_progress set default 0, alter cn_weight set default 0,
  alter cn_cost set default 0, alter cn_budget set default 0, alter cn_labor_cost set default 0,
  alter cn_additional_cost set default 0, alter cn_project_id set default -1, alter cn_ref_pms_id set default -1,
  alter cn_is_leaf set default true;
-- The task rows of tn_pms, as the SQL names them.
create view tn_task as select * from tn_pms where class_id = 112;

-- Task assignments: exactly these four columns in this order (the code inserts without a column list).
create table pms_taskuser (
  cn_task_id    integer not null,
  cn_reluser_id integer not null,               -- users.object_id
  cn_prate      numeric,                        -- share in percent
  cn_delegate   char(1),                        -- Y / N
  primary key (cn_task_id, cn_reluser_id)
);

-- Precedence: CN_TASK_ID follows CN_RELTASK_ID by the relation FS, FF, SS or SF.
create table pms_prectask (
  cn_task_id    integer not null,
  cn_reltask_id integer not null,
  cn_relation   varchar(2),
  primary key (cn_task_id, cn_reltask_id)
);

-- Work rows of get_expand_pms and pms_tree_imp, kept apart by user and session.
create table pms_expand (
  current_id    integer,
  session_name  varchar(100),
  par_object_id integer,
  son_object_id integer,
  son_class_id  integer,
  ilevel        integer
);
create table tn_pms_imp (
  user_id       integer,
  session_name  varchar(100),
  par_object_id integer,
  son_object_id integer,
  ilevel        integer
);

-- Work calendar: a row is a day off, fully (yes_no 1) or half (0.5); a day without a row is a working day.
-- project_object_id 0 is the calendar of every project.
create table off_day (
  project_object_id integer not null default 0,
  off_day           timestamp not null,
  yes_no            numeric not null,
  description       varchar(100),
  primary key (project_object_id, off_day)
);

-- Product attributes of users.
alter table users
  add column cn_korean_name        varchar(50),
  add column cn_daily_rate         numeric default 0,
  add column cn_skill_category1    varchar(100),
  add column cn_skill_category2    varchar(100),
  add column cn_skill_subcategory1 varchar(100),
  add column cn_skill_subcategory2 varchar(100),
  add column cn_additional_skill   varchar(250);

-- ---------------------------------------------------------------------------------------------------------
-- Registry
insert into sm_class (class_id, class_name, table_name, super_class_id, class_kind, hierarchical) values
  (100, 'Projects', 'tn_projects', null, 'OBJECT', false),
  (101, 'Project Group', 'tn_projects', 100, 'OBJECT', false),
  (102, 'Project', 'tn_project', 100, 'OBJECT', false),
  (110, 'PMS', 'tn_pms', null, 'OBJECT', false),
  (111, 'Schedule', 'tn_schedule', 110, 'OBJECT', false),
  (112, 'Task', 'tn_pms', 110, 'OBJECT', false),
  (120, 'Documents', 'tn_documents', null, 'OBJECT', false),
  (121, 'Document Folder', 'tn_documents', 120, 'OBJECT', false),
  (122, 'Document', 'tn_documents', 120, 'OBJECT', false),
  (130, 'File Type', 'tn_file_type', null, 'LOOKUP', false),
  (131, 'Project User Type', 'tn_link_type', null, 'LOOKUP', false),
  (132, 'OEM Name', 'tn_oem_name', null, 'LOOKUP', false),
  (133, 'User PMS Role', 'tn_user_pms_role', null, 'LOOKUP', false),
  (140, 'Admin Setting', 'tdmx_admin_setting', null, 'OBJECT', false),
  (150, 'Project Users Relation', 'tn_usr_prj_rel', null, 'LINK', false),
  (151, 'PMS Projects Relation', 'tn_pms_prj_rel', null, 'LINK', false),
  (152, 'PMS Documents Relation', 'tn_pms_doc_rel', null, 'LINK', false),
  (153, 'Project Documents Relation', 'tn_doc_prj_rel', null, 'LINK', false),
  (154, 'PMS Dependent Of', 'tn_pms_dep', null, 'LINK', false),
  (160, 'Projects Tree', 'tn_prj_tree', null, 'LINK', true),
  (161, 'PMS Tree', 'pms_tree', null, 'LINK', true),
  (162, 'Documents Tree', 'tn_doc_tree', null, 'LINK', true);

insert into sm_link_rule (link_class_id, class_id1, class_id2) values
  (150, 100, 1),       -- project - user (CN_LINK_TYPE: manager, leader, engineer)
  (151, 100, 110),     -- project - schedule
  (152, 110, 120),     -- task - document (deliverables, CN_WEIGHT)
  (153, 100, 120),     -- project - document
  (154, 112, 111),     -- task - sub-project schedule (CN_WEIGHT)
  (160, 101, 100),     -- project group > group or project
  (161, 110, 112),     -- WBS: schedule or task > task
  (162, 120, 120);     -- document > document

insert into sm_attribute (class_id, attribute_name, referenced_class_id) values
  (150, 'cn_link_type', 131),
  (110, 'cn_project_id', 102), (111, 'cn_project_id', 102), (112, 'cn_project_id', 102);

insert into sm_sequence (sequence_name) values ('Project Id'), ('PMS Id'), ('Document Id');

-- Lookup rows and groups the code asks for by name.
insert into tn_link_type (class_id, object_id, tdm_name, description)
  select 131, nextval('sm_object_id_seq'), n, n from unnest(array['Project Manager', 'Project Leader', 'PMS Engineer']) n;
insert into auth_groups (object_id, group_name)
  select nextval('sm_object_id_seq'), n from unnest(array['Project Creator', 'Project Manager', 'Project Leader', 'PMS Engineer']) n;
insert into tn_user_pms_role (class_id, object_id, tdm_name, description)
  select 133, nextval('sm_object_id_seq'), n, n from unnest(array['Project Manager', 'Project Leader', 'PMS Engineer']) n;

-- ---------------------------------------------------------------------------------------------------------
-- Routines

-- Fills pms_expand with every node under p_root in the WBS tree (the root itself left out), ilevel 1 for
-- its children, after removing the rows this user and session had there.
create procedure get_expand_pms(p_root numeric, p_user numeric, p_session varchar)
language plpgsql as $$
begin
  delete from pms_expand where current_id = p_user and session_name = p_session;
  insert into pms_expand (current_id, session_name, par_object_id, son_object_id, son_class_id, ilevel)
    with recursive t (par_object_id, son_object_id, son_class_id, ilevel) as (
      select par_object_id, son_object_id, son_class_id, 1 from pms_tree where par_object_id = p_root
      union all
      select c.par_object_id, c.son_object_id, c.son_class_id, t.ilevel + 1
        from pms_tree c, t where c.par_object_id = t.son_object_id
    ) cycle son_object_id set looped using path
    select p_user, p_session, par_object_id, son_object_id, son_class_id, ilevel from t where not looped;
end $$;

-- Fills tn_pms_imp with the chain of WBS links from p_object up to its schedule: ilevel 1 is the link
-- (parent, p_object), the highest ilevel the link under the root. Rows this user and session had go first.
create procedure pms_tree_imp(p_object numeric, p_user numeric, p_session varchar)
language plpgsql as $$
begin
  delete from tn_pms_imp where user_id = p_user and session_name = p_session;
  insert into tn_pms_imp (user_id, session_name, par_object_id, son_object_id, ilevel)
    with recursive t (par_object_id, son_object_id, ilevel) as (
      select par_object_id, son_object_id, 1 from pms_tree where son_object_id = p_object
      union all
      select c.par_object_id, c.son_object_id, t.ilevel + 1
        from pms_tree c, t where c.son_object_id = t.par_object_id
    ) cycle par_object_id set looped using path
    select p_user, p_session, par_object_id, son_object_id, ilevel from t where not looped;
end $$;

-- How much of a day is off for p_owner: the largest yes_no of the day's off_day rows for every project (0)
-- or for p_owner itself; 0 for a working day.
create function off_part(p_owner numeric, p_day date) returns numeric
language sql stable as $$
  select coalesce(max(yes_no), 0) from off_day
   where project_object_id in (0, p_owner) and off_day >= p_day and off_day < p_day + 1
$$;

-- Working days from p_start to p_end, both ends counted: a day off counts 0, a half day off 0.5.
create function get_duration(p_owner numeric, p_start timestamp, p_end timestamp) returns numeric
language sql stable strict as $$
  select coalesce(sum(1 - off_part(p_owner, d::date)), 0)
    from generate_series(p_start::date, p_end::date, interval '1 day') d
$$;

-- The day on which a task of p_duration working days starting on p_start ends (get_duration of the two is
-- p_duration); the start itself when p_duration is 0 or less. The time of day of p_start is kept.
create function get_end_date(p_owner numeric, p_start timestamp, p_duration numeric) returns timestamp
language plpgsql stable strict as $$
declare
  d    date := p_start::date;
  done numeric := 1 - off_part(p_owner, d);
begin
  while done < p_duration loop
    d := d + 1;
    done := done + 1 - off_part(p_owner, d);
  end loop;
  return d + (p_start - p_start::date);
end $$;

-- The day on which a task of p_duration working days ending on p_end starts (get_end_date backwards).
create function get_start_date(p_owner numeric, p_end timestamp, p_duration numeric) returns timestamp
language plpgsql stable strict as $$
declare
  d    date := p_end::date;
  done numeric := 1 - off_part(p_owner, d);
begin
  while done < p_duration loop
    d := d - 1;
    done := done + 1 - off_part(p_owner, d);
  end loop;
  return d + (p_end - p_end::date);
end $$;

-- CNT > 0 when p_next is reached from p_prev along the predecessor links (CN_TASK_ID -> CN_RELTASK_ID),
-- i.e. when a link between them would close a loop.
create function get_expand_prc(p_prev numeric, p_next numeric) returns table (cnt integer)
language sql stable as $$
  with recursive t (cn_task_id, cn_reltask_id) as (
    select cn_task_id, cn_reltask_id from pms_prectask where cn_task_id = p_prev
    union
    select p.cn_task_id, p.cn_reltask_id from pms_prectask p, t where p.cn_task_id = t.cn_reltask_id
  )
  select count(distinct cn_task_id)::integer from t where cn_reltask_id = p_next
$$;

-- LIKE on a number compares the text Oracle's implicit conversion gives it (TO_CHAR: 15, .5, -.25), as the
-- searches' cost and progress filters expect.
create function number_like(p_number numeric, p_pattern text) returns boolean language sql immutable
  as $$ select regexp_replace(trim_scale(p_number)::text, '^(-?)0\.', '\1.') like p_pattern $$;
create operator ~~ (leftarg = numeric, rightarg = text, function = number_like);

