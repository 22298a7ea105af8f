-- Stand-in for the PDM host's own tables (class registry, users and groups, operations and who
-- may run them, the host-side classes the hooks touch) and this project's class rows.

create sequence sm_object_id_seq start 1000;

-- Class registry: a class's attributes live in its table joined with its super class's table.
-- A tree link class (is_tree) links a parent (object 1) to a child (object 2).
create table sm_classes (
    class_id smallint primary key,
    class_name varchar(80) not null unique,
    table_name varchar(80) not null,
    super_class_id smallint,
    is_tree boolean not null default false
);

create table users (
    object_id integer primary key,
    login varchar(40) not null unique,
    cn_korean_name varchar(80),
    first_name varchar(80),
    last_name varchar(80),
    user_title varchar(80),
    user_division varchar(80),
    cn_daily_rate numeric default 0
);
create table auth_groups (object_id integer primary key, group_name varchar(80) not null unique);
create table user_group (object_id serial primary key, usr_object_id integer not null, grp_object_id integer not null);

-- Operations, and the groups that may run each on a class (any class when class_id is null).
create table sm_operations (object_id integer primary key, op_name varchar(80) not null unique);
create table sm_operation_rights (op_object_id integer not null, grp_object_id integer not null, class_id smallint);

-- Host-side classes that the hooks read or write.
create table tn_project (class_id smallint not null, object_id integer primary key, tdm_id varchar(40), cn_project_name varchar(255));
create table tn_document (class_id smallint not null, object_id integer primary key, tdm_id varchar(40), state integer not null default 0);
create table tn_fmea_element (
    class_id smallint not null, object_id integer primary key, tdm_description varchar(255),
    cn_function varchar(255), cn_failure_mode integer, cn_failure_cause integer,
    cn_sev integer, cn_occ integer, cn_det integer, cn_rev_sev integer, cn_rev_occ integer, cn_rev_det integer,
    cn_rpn integer, cn_rev_rpn integer
);
create table tn_failure_mode (class_id smallint not null, object_id integer primary key, tdm_description varchar(255));
create table tn_failure_cause (class_id smallint not null, object_id integer primary key, tdm_description varchar(255));

insert into sm_classes (class_id, class_name, table_name, super_class_id, is_tree) values
    (10, 'PMS', 'tn_pms', null, false),
    (11, 'Task', 'tn_task', 10, false),
    (12, 'Schedule', 'tn_schedule', 10, false),
    (20, 'PMS Tree', 'pms_tree', null, true),
    (21, 'PMS Project Relation', 'pms_prj_rel', null, false),
    (22, 'PMS Document Relation', 'pms_doc_rel', null, false),
    (23, 'PMS Dependent Of', 'pms_dependent_of', null, false),
    (30, 'Project', 'tn_project', null, false),
    (31, 'Document', 'tn_document', null, false),
    (40, 'FMEA Element', 'tn_fmea_element', null, false),
    (41, 'Failure Mode', 'tn_failure_mode', null, false),
    (42, 'Failure Cause', 'tn_failure_cause', null, false),
    (50, 'User', 'users', null, false);

insert into users (object_id, login, first_name, last_name) values (1, 'admin', 'System', 'Administrator');

insert into sm_operations (object_id, op_name) values
    (1, 'Add'), (2, 'Update'), (3, 'Delete'), (4, 'Link'), (5, 'Unlink'), (6, 'New Revision'), (7, 'Release');
