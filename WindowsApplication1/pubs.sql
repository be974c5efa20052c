-- The database pubs: its table authors, with invented rows. Both SQL Server and PostgreSQL take this file.
DROP TABLE IF EXISTS authors;
CREATE TABLE authors (
    au_id varchar(11) NOT NULL PRIMARY KEY,
    au_fname varchar(20) NOT NULL,
    au_lname varchar(40) NOT NULL
);
INSERT INTO authors (au_id, au_fname, au_lname) VALUES
    ('111-11-1001', 'Aiko', 'Tanaka'),
    ('111-11-1002', 'Ben', 'Carter'),
    ('111-11-1003', 'Chika', 'Suzuki'),
    ('111-11-1004', 'Dan', 'Moreno'),
    ('111-11-1005', 'Emi', 'Kato'),
    ('111-11-1006', 'Frank', 'Olsen'),
    ('111-11-1007', 'Gen', 'Mori'),
    ('111-11-1008', 'Hana', 'Ito'),
    ('111-11-1009', 'Ivan', 'Petrov'),
    ('111-11-1010', 'Jun', 'Sato');
