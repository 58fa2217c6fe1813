-- Seed of the SQL Server stand-in's xmlnet database: made-up notes, each a piece of markup.
CREATE TABLE employees (notes TEXT);
INSERT INTO employees VALUES
('<p>Speaks <b>French</b> and Dutch.</p>'),
('<p>Joined in <i>spring</i>.</p>'),
('<p>Leads the &amp; team.</p>');
