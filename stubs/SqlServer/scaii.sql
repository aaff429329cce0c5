-- Seed of the SQL Server stand-in: the parts that the README's run reports on.
CREATE TABLE spartes (Clave TEXT, Descripcion TEXT, Existencia INTEGER, Precio REAL);
INSERT INTO spartes VALUES
  ('P-001', 'Tornillo 1/4', 120, 0.5),
  ('P-002', 'Tuerca 1/4', 300, 0.25),
  ('P-003', 'Rondana plana', 0, 0.1),
  ('P-004', 'Abrazadera', NULL, 12.75);
