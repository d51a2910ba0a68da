// Stand-in for Active Directory, which is not rebuilt here: an LDAP server on 127.0.0.1 built on
// ldapjs 2.3.3. It accepts the binds the library sends ("DOMAIN\user" or a DN, with the password the
// data file gives; an empty name binds anonymously) and answers base, one-level and subtree
// searches with the entries of a JSON data file, read again for every request:
//   { "accounts": [{ "name": "localhost\\svc", "password": "..." }],
//     "rootDSE": { "defaultNamingContext": "...", ... },
//     "entries": [{ "dn": "CN=...,DC=...", "attributes": { "objectClass": ["top", "user"], ... } }] }
// Usage: node server.js <data file> [port]
const fs = require('fs');
const ldap = require('ldapjs');

const dataFile = process.argv[2];
const port = Number(process.argv[3] || 389);

function load() {
  return JSON.parse(fs.readFileSync(dataFile, 'utf8'));
}

function normalize(dn) {
  return String(dn || '').split(',').map((part) => part.trim()).filter((part) => part !== '').join(',').toLowerCase();
}

function parent(dn) {
  const index = dn.indexOf(',');
  return index < 0 ? '' : dn.substring(index + 1);
}

const server = ldap.createServer({ strictDN: false });

server.bind('', (req, res, next) => {
  const name = String(req.dn.toString()).trim();
  const password = req.credentials || '';
  if (name === '' && password === '') {
    res.end();
    return next();
  }
  const account = load().accounts.find((a) => normalize(a.name) === normalize(name));
  if (!account || account.password !== password) return next(new ldap.InvalidCredentialsError(name));
  res.end();
  return next();
});

server.search('', (req, res, next) => {
  const data = load();
  const base = normalize(req.dn.toString());
  const scope = req.scope;
  if (process.env.LDAP_DEBUG) console.log('search', JSON.stringify(req.dn.toString()), scope, req.filter.toString());
  // Mono's DirectoryEntry reads structuralObjectClass for SchemaClassName: the last objectClass.
  const withClass = (attributes) => {
    const classes = [].concat(attributes.objectClass || ['top']);
    return Object.assign({ structuralObjectClass: classes[classes.length - 1] }, attributes);
  };
  let entries = data.entries.map((e) => ({ dn: e.dn, key: normalize(e.dn), attributes: withClass(e.attributes) }));
  if ((base === '' || base === 'rootdse') && scope === 'base') {
    entries = [{ dn: '', key: '', attributes: withClass(Object.assign({ objectClass: ['top'] }, data.rootDSE)) }];
  } else if (scope === 'base') {
    entries = entries.filter((e) => e.key === base);
  } else if (scope === 'one') {
    entries = entries.filter((e) => parent(e.key) === base);
  } else {
    entries = entries.filter((e) => base === '' || e.key === base || e.key.endsWith(',' + base));
  }
  if (scope === 'base' && entries.length === 0) return next(new ldap.NoSuchObjectError(req.dn.toString()));
  for (const entry of entries) {
    if (req.filter.matches(entry.attributes)) {
      // An attribute that is asked for by name and missing goes back with no values, as an empty
      // collection (Mono's DirectorySearcher otherwise has no collection for it at all).
      const attributes = Object.assign({}, entry.attributes);
      const present = Object.keys(attributes).map((name) => name.toLowerCase());
      for (const name of req.attributes) {
        if (name !== '*' && name !== '+' && !present.includes(name.toLowerCase())) attributes[name] = [];
      }
      res.send({ dn: entry.dn, attributes });
    }
  }
  res.end();
  return next();
});

// A connection idle for 300 ms is closed, so Mono's LDAP client ends its reader thread by
// itself rather than having it aborted in a socket read when the entry is finalized.
server.server.on('connection', (socket) => socket.setTimeout(300, () => socket.destroy()));

server.listen(port, '127.0.0.1', () => console.log('listening on 127.0.0.1:' + port));

// With STANDIN_PARENT_PID set, the server stops when that process is gone.
const parentPid = Number(process.env.STANDIN_PARENT_PID || 0);
if (parentPid) {
  setInterval(() => {
    try { process.kill(parentPid, 0); } catch (e) { process.exit(0); }
  }, 1000).unref();
}
