-- SQLite schema for the tables that the libraries read and write.
CREATE TABLE server_logs (
    id INTEGER PRIMARY KEY AUTOINCREMENT,
    source INTEGER NOT NULL,
    type INTEGER NOT NULL,
    data TEXT,
    acknowledged BOOLEAN NOT NULL DEFAULT 0,
    updated_at DATETIME,
    created_at DATETIME
);

CREATE TABLE roles (
    id INTEGER PRIMARY KEY AUTOINCREMENT,
    name TEXT,
    is_admin BOOLEAN NOT NULL DEFAULT 0,
    can_edit_records BOOLEAN NOT NULL DEFAULT 0,
    can_enter_exit_users BOOLEAN NOT NULL DEFAULT 0,
    can_login BOOLEAN NOT NULL DEFAULT 0,
    can_login_guard_app BOOLEAN NOT NULL DEFAULT 0
);

CREATE TABLE pictures (
    id INTEGER PRIMARY KEY AUTOINCREMENT,
    external_id TEXT,
    external_data TEXT,
    employee_no TEXT,
    picture BLOB,
    thumbnail BLOB,
    tiny BLOB,
    picture_size INTEGER,
    thumbnails_created BOOLEAN
);

CREATE TABLE users (
    id INTEGER PRIMARY KEY AUTOINCREMENT,
    external_id TEXT,
    external_data TEXT,
    external_data_2 TEXT,
    login TEXT,
    salt TEXT,
    crypted_password TEXT,
    first_name TEXT,
    last_name TEXT,
    mi TEXT,
    employee_no TEXT,
    company_id INTEGER,
    role_id INTEGER REFERENCES roles(id),
    picture_id INTEGER REFERENCES pictures(id),
    telephone TEXT,
    address_zip TEXT,
    state TEXT,
    address_city TEXT,
    address_line_1 TEXT,
    address_line_2 TEXT,
    email TEXT,
    start_date DATETIME,
    end_date DATETIME,
    active BOOLEAN,
    is_visitor BOOLEAN NOT NULL DEFAULT 0,
    user_field_data_1 TEXT,
    user_field_data_2 TEXT,
    user_field_data_3 TEXT,
    user_field_data_4 TEXT,
    user_field_data_5 TEXT,
    user_field_data_6 TEXT,
    deleted_at DATETIME
);

CREATE TABLE users_ntids (
    user_id INTEGER NOT NULL REFERENCES users(id),
    ntid TEXT,
    sid TEXT,
    deleted_at DATETIME
);
