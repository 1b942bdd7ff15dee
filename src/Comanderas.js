// Script shared by the comandera's pages.
function dosDigitos(n) { return (n < 10 ? "0" : "") + n; }

// Counts down to the next reload in the span "falta" of the status bar.
function cuentaRegresiva() {
    var falta = document.getElementById("falta");
    if (!falta || typeof cuantoFalta === "undefined") return;
    setInterval(function () {
        if (cuantoFalta > 0) cuantoFalta--;
        falta.textContent = dosDigitos(Math.floor(cuantoFalta / 60)) + ":" + dosDigitos(cuantoFalta % 60);
    }, 1000);
}

// A short sound when the display declared "avisa".
function suenaAviso() {
    if (typeof avisa === "undefined" || !avisa) return;
    try {
        var ctx = new (window.AudioContext || window.webkitAudioContext)(), osc = ctx.createOscillator();
        osc.connect(ctx.destination);
        osc.start();
        osc.stop(ctx.currentTime + 0.2);
    } catch (e) { }
}

// Gives every order block the height of the tallest.
function mismaAltura(activa) {
    if (!activa) return;
    var bloques = document.querySelectorAll(".unaComanda"), alto = 0, i;
    for (i = 0; i < bloques.length; i++) alto = Math.max(alto, bloques[i].offsetHeight);
    for (i = 0; i < bloques.length; i++) bloques[i].style.minHeight = alto + "px";
}

// The select elGrupo shows only the products (losProductos) of the chosen group.
function filtraGrupos() {
    var grupo = document.getElementById("elGrupo");
    if (!grupo) return;
    grupo.onchange = function () {
        var productos = document.querySelectorAll("[name=losProductos]");
        for (var i = 0; i < productos.length; i++)
            productos[i].style.display = (grupo.value === "0" || productos[i].getAttribute("idgrupo") === grupo.value) ? "" : "none";
    };
}

// Calls ComanderaWeb.asmx/Actualiza with all its arguments, then reloads the page.
function actualiza(datos, retiene) {
    var args = { EsteIdComanda: 0, listaDeProductos: "", numeroDeComanda: 0, enviaAProduccion: 0, terminaComanda: 0, idMesa: 0, retieneComandasTerminadas: retiene || 0 };
    for (var k in datos) args[k] = datos[k];
    var x = new XMLHttpRequest();
    x.open("POST", "ComanderaWeb.asmx/Actualiza");
    x.setRequestHeader("Content-Type", "application/json; charset=utf-8");
    x.onloadend = function () { location.reload(); };
    x.send(JSON.stringify(args));
}

// Clicks on the display: a notice, "A Producción", "Terminar", an item or an order's header.
function clicsDeLaComandera(contenedor, retiene) {
    contenedor.addEventListener("click", function (e) {
        var t = e.target, aviso = t.closest(".unaviso"), comanda = t.closest(".unaComanda");
        if (aviso) return actualiza({ listaDeProductos: "Aviso", EsteIdComanda: +aviso.getAttribute("idaviso") }, retiene);
        if (!comanda) return;
        var mesa = +comanda.getAttribute("idmesa"), numero = +comanda.getAttribute("comanda"), item = t.closest("td[idcomanda]"), encabezado = t.closest(".encabezado");
        if (t.closest("[name=aProduccion]")) {
            e.preventDefault();
            actualiza({ enviaAProduccion: 1, numeroDeComanda: numero, idMesa: mesa }, retiene);
        } else if (t.closest("[name=terminar]")) {
            actualiza({ terminaComanda: 1, numeroDeComanda: numero, idMesa: mesa }, retiene);
        } else if (item) {
            actualiza({ EsteIdComanda: +item.getAttribute("idcomanda"), numeroDeComanda: numero, idMesa: mesa }, retiene);
        } else if (encabezado) {
            var ids = [], pendientes = comanda.querySelectorAll("tr:not(.servido) td[idcomanda]");
            for (var i = 0; i < pendientes.length; i++) ids.push(pendientes[i].getAttribute("idcomanda"));
            actualiza({ listaDeProductos: ids.join(","), numeroDeComanda: +encabezado.getAttribute("numcomanda"), idMesa: +encabezado.getAttribute("idmesa") }, retiene);
        }
    });
}
