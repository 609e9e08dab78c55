' area de um cubo, calculada numa sub-rotina
const LIMITE = 100
dim lado as word
dim area as long
dim media as integer
lado = 12
gosub calcula
media = (area - LIMITE) / -4
end

calcula:
area = lado * lado * 6
return
