-- 016_MideZo: tables the remaining monitor jobs write that nothing else creates.
-- Demander (job 78): salesman licences per branch, written by LicencaDemander.Gravar.
CREATE TABLE IF NOT EXISTS control_sallesman (
  id_branch INT NOT NULL,
  count_sallesman INT NOT NULL DEFAULT 0,
  PRIMARY KEY (id_branch)
);
