-- Tables and routines of the PMS add-on, for PostgreSQL with orafce (the session's Oracle-syntax
-- SQL runs as written). Only the columns that the hooks and pages read or write.

-- The PMS class; Task and Schedule are its subclasses. Unset ids are -1, an unset WBS code '-1'.
create table tn_pms (
    class_id smallint not null,
    object_id integer primary key,
    tdm_id varchar(40),
    revision integer not null default 1,
    par_revision integer,
    state integer not null default 0,
    tdm_description varchar(255),
    cn_project_name varchar(255),
    cn_project_id integer default -1,
    cn_ref_pms_id integer default -1,
    cn_wbs_code varchar(60) default '-1',
    cn_is_leaf boolean default true,
    cn_plan_start timestamp,
    cn_plan_end timestamp,
    cn_result_start timestamp,
    cn_result_end timestamp,
    cn_term numeric default 0,
    cn_progress numeric default 0,
    cn_weight numeric default 0,
    cn_cost numeric default 0,
    cn_budget numeric default 0,
    cn_labor_cost numeric default 0,
    cn_additional_cost numeric default 0
);

create table tn_task (object_id integer primary key);

-- Phase columns: pl, cd, pd, pa, pe, pp for WBS codes 1 to 6. A schedule of a division is open
-- to the users of that division only.
create table tn_schedule (
    object_id integer primary key,
    cn_division varchar(80),
    cn_plan_pl_s timestamp, cn_plan_pl_e timestamp, cn_actual_pl_s timestamp, cn_actual_pl_e timestamp,
    cn_plan_cd_s timestamp, cn_plan_cd_e timestamp, cn_actual_cd_s timestamp, cn_actual_cd_e timestamp,
    cn_plan_pd_s timestamp, cn_plan_pd_e timestamp, cn_actual_pd_s timestamp, cn_actual_pd_e timestamp,
    cn_plan_pa_s timestamp, cn_plan_pa_e timestamp, cn_actual_pa_s timestamp, cn_actual_pa_e timestamp,
    cn_plan_pe_s timestamp, cn_plan_pe_e timestamp, cn_actual_pe_s timestamp, cn_actual_pe_e timestamp,
    cn_plan_pp_s timestamp, cn_plan_pp_e timestamp, cn_actual_pp_s timestamp, cn_actual_pp_e timestamp
);

-- The tree link: object 1 is the parent, object 2 the child.
create table pms_tree (
    class_id smallint not null,
    object_id integer primary key,
    class_id1 smallint not null,
    object_id1 integer not null,
    class_id2 smallint not null,
    object_id2 integer not null,
    par_object_id integer generated always as (object_id1) stored,
    son_object_id integer generated always as (object_id2) stored
);

-- Link classes: a schedule (object 1) to its project, a document to a PMS item, an object
-- (object 1) dependent on a schedule.
create table pms_prj_rel (
    class_id smallint not null, object_id integer primary key,
    class_id1 smallint not null, object_id1 integer not null, class_id2 smallint not null, object_id2 integer not null
);
create table pms_doc_rel (
    class_id smallint not null, object_id integer primary key,
    class_id1 smallint not null, object_id1 integer not null, class_id2 smallint not null, object_id2 integer not null,
    cn_weight numeric default 0
);
create table pms_dependent_of (
    class_id smallint not null, object_id integer primary key,
    class_id1 smallint not null, object_id1 integer not null, class_id2 smallint not null, object_id2 integer not null,
    cn_weight numeric default 0
);

create table pms_taskuser (cn_task_id integer not null, cn_reluser_id integer not null, cn_prate numeric, cn_delegate integer);
create table pms_prectask (cn_task_id integer not null, cn_prec_task_id integer);

-- Work rows, keyed by user and session name.
create table tn_pms_imp (user_id integer, session_name varchar(200), ilevel integer, par_object_id integer);
create table pms_expand (
    current_id integer, session_name varchar(200), ilevel integer,
    par_object_id integer, son_object_id integer, son_class_id smallint
);

-- One tn_pms_imp row per ancestor of the object: ilevel 1 for its parent, the top ancestor last.
create procedure pms_tree_imp(p_object_id integer, p_user_id integer, p_session_name varchar)
language sql as $$
    insert into tn_pms_imp (user_id, session_name, ilevel, par_object_id)
    with recursive up (ilevel, par_object_id) as (
        select 1, par_object_id from pms_tree where son_object_id = p_object_id
        union
        select up.ilevel + 1, t.par_object_id from up join pms_tree t on t.son_object_id = up.par_object_id
    )
    select p_user_id, p_session_name, ilevel, par_object_id from up;
$$;

-- One pms_expand row per descendant of the root (ilevel 1 for its children); the root is no row.
create procedure get_expand_pms(p_root_id integer, p_user_id integer, p_session_name varchar)
language sql as $$
    insert into pms_expand (current_id, session_name, ilevel, par_object_id, son_object_id, son_class_id)
    with recursive down (ilevel, par_object_id, son_object_id, son_class_id) as (
        select 1, par_object_id, son_object_id, class_id2 from pms_tree where par_object_id = p_root_id
        union
        select down.ilevel + 1, t.par_object_id, t.son_object_id, t.class_id2
        from down join pms_tree t on t.par_object_id = down.son_object_id
    )
    select p_user_id, p_session_name, ilevel, par_object_id, son_object_id, son_class_id from down;
$$;

-- Working days, Monday to Friday, from start to end inclusive.
create function get_duration(p_id numeric, p_start timestamp, p_end timestamp) returns numeric
language sql stable as $$
    select count(*)::numeric
    from generate_series(p_start::date, p_end::date, interval '1 day') d
    where extract(isodow from d) < 6;
$$;

-- The day on which the given number of working days, counted from start, ends.
create function get_end_date(p_id numeric, p_start timestamp, p_duration numeric) returns timestamp
language sql stable as $$
    select d
    from generate_series(p_start::date, p_start::date + (ceil(p_duration)::integer * 2 + 7), interval '1 day') d
    where extract(isodow from d) < 6
    order by d
    offset greatest(ceil(p_duration)::integer - 1, 0)
    limit 1;
$$;
