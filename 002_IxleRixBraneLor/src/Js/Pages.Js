// Called by the script that VBPage.ShowPages writes: a link to each page, ?<Other>Page=N, with the
// current page as plain text.
function Pages(page, pageCount, recordCount, name) {
  var links = [];
  for (var i = 1; i <= pageCount; i++)
    links.push(i == page ? '<b>' + i + '</b>' : '<a href="?' + name + '=' + i + '">' + i + '</a>');
  document.write(recordCount + ': ' + links.join(' '));
}
