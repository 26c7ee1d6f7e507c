create table department (
    dept_id integer primary key,
    dept_name varchar(40),
    dept_head_id integer
);
