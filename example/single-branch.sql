-- The demo company with a single branch (for the branch selector).
update oadm set mltpbrnchs = 'N';
