// Stand-in for AWS Kinesis as 035_BluvisionDataManagerPlugin reads it (ListShards, GetShardIterator AT_TIMESTAMP,
// GetRecords): the kinesalite server, streams and records in memory. Start: node server.js --port <port>
// kinesalite leaves an AT_TIMESTAMP request unanswered while no record of the shard is at or after that time; Kinesis
// then gives an iterator at the shard's tip, so such a request is answered as LATEST.
var argv = require('minimist')(process.argv.slice(2)), db = require('kinesalite/db')
var sPath = require.resolve('kinesalite/actions/getShardIterator'), getShardIterator = require(sPath)
require.cache[sPath].exports = function(store, data, cb) {
  if (data.ShardIteratorType != 'AT_TIMESTAMP' || data.Timestamp == null) return getShardIterator(store, data, cb)
  var bFound = false, ix
  try { ix = db.resolveShardId(data.ShardId).shardIx } catch (e) { return getShardIterator(store, data, cb) }
  store.getStreamDb(data.StreamName).createReadStream({gt: db.shardIxToHex(ix), lt: db.shardIxToHex(ix + 1)})
    .on('data', function(item) { bFound = bFound || item.value.ApproximateArrivalTimestamp >= data.Timestamp })
    .on('error', cb)
    .on('end', function() {
      if (!bFound && data.Timestamp * 1000 <= Date.now()) data = Object.assign({}, data, {ShardIteratorType: 'LATEST', Timestamp: null})
      getShardIterator(store, data, cb)
    })
}
require('kinesalite')(argv).listen(argv.port || 4567)
