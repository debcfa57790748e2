CREATE TABLE application_settings (
    db_version NVARCHAR(50) NULL,
    product_id NVARCHAR(50) NULL,
    installed_date DATETIME DEFAULT CURRENT_TIMESTAMP,
    show_registration_ind BIT DEFAULT 1,
    app_enabled_ind BIT DEFAULT 1,
    show_wizard_ind BIT DEFAULT 1,
    registration_license NVARCHAR(100) NULL
)
GO
INSERT INTO application_settings (db_version) VALUES ('')
GO
CREATE TABLE users (
    user_name NVARCHAR(50) NOT NULL PRIMARY KEY,
    password NVARCHAR(50) NOT NULL,
    parent_ind BIT DEFAULT 0
)
GO
