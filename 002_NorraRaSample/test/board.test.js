// Job 4: the board's scripts, loaded into one global scope as the page loads them.
const test = require('node:test');
const assert = require('node:assert');
const fs = require('node:fs');
const vm = require('node:vm');

const page = vm.createContext({});
for (const file of ['sharepoint-factory-holidaylib.js', 'traindepartures-script.js'])
  vm.runInContext(fs.readFileSync(`${__dirname}/../src/wpresources/${file}`, 'utf8'), page);

const timeTable = [
  '# 例駅', 'a:快速;快;#cc0000', 'l:各駅停車;各',
  '[MON][TUE][WED][THU][FRI]', '8: l00 a10 l20 l30 l40',
  '[SAT][SUN]', '8: l15', '[HOL]', '8: a25'].join('\n');

const next = (date) => Array.from(page.TrainDepartures_nextTrains(page.TrainDepartures_parse(timeTable), date, 5, 3),
  (t) => `${t.train.hour}:${t.train.minute}/${t.left}`);

test('board lists the next three trains of the day from now plus the margin', () => {
  assert.deepStrictEqual(next(new Date(2026, 11, 16, 8, 3)), ['8:10/2', '8:20/12', '8:30/22']);
  assert.deepStrictEqual(next(new Date(2026, 11, 20, 8, 3)), ['8:15/7']);
  assert.deepStrictEqual(next(new Date(2026, 10, 23, 8, 3)), ['8:25/17']);
  const html = page.TrainDepartures_makeHtml(timeTable, 5, 'font-weight: bold', 'http://station.example/', new Date(2026, 11, 16, 8, 3));
  assert.match(html, /<span style="font-weight: bold; color: #cc0000">快速<\/span>/);
  assert.match(html, /<a href="http:\/\/station.example\/" target="_blank">駅の時刻表<\/a>/);
});

test('holidays: Happy Mondays, equinox, substitute and in-between days', () => {
  const holidays = ['2026-01-12', '2026-03-20', '2026-05-06', '2026-09-22', '2026-09-23'];
  const workdays = ['2026-01-05', '2026-03-19', '2026-05-07', '2026-09-24'];
  const isHoliday = (d) => page.HolidayLib_isHoliday(new Date(`${d}T12:00:00`));
  assert.deepStrictEqual(holidays.filter(isHoliday), holidays);
  assert.deepStrictEqual(workdays.filter(isHoliday), []);
});
