// showDiloger(url, height, width, title): opens a page of the console as a dialog over the list;
// closeDiloger(reload) closes it and, when asked, reloads the list that opened it.
function showDiloger(url, height, width, title) {
  closeDiloger(false);
  var box = document.createElement('div');
  box.id = 'diloger';
  box.style.cssText = 'position:fixed;top:40px;left:50%;margin-left:-' + (width / 2) + 'px;width:' + width + 'px;background:#fff;border:1px solid #888;z-index:99';
  box.innerHTML = '<div style="background:#dde;padding:4px"><b></b><a href="javascript:closeDiloger(true)" style="float:right">×</a></div>' +
    '<iframe frameborder="0" style="width:100%;height:' + height + 'px"></iframe>';
  box.getElementsByTagName('b')[0].appendChild(document.createTextNode(title));
  box.getElementsByTagName('iframe')[0].src = url;
  document.body.appendChild(box);
}
function closeDiloger(reload) {
  var box = document.getElementById('diloger');
  if (box) box.parentNode.removeChild(box);
  if (reload) location.href = location.pathname;
}
